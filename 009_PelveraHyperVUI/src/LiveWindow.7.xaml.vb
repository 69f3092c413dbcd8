Partial Public Class LiveWindow
    Inherits System.Windows.Window

#Region "Variables"
    ''' <summary>
    ''' Because these fields are WithEvents, a Handles clause follows the field: assigning another
    ''' control moves its handlers there, and assigning Nothing detaches them.
    ''' </summary>
    Friend WithEvents tbkHostnameValid As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' PasswordBox.Password is not a dependency property, so it cannot be data-bound and must be
    ''' read in code.
    ''' </summary>
    Friend WithEvents pwbpassword As System.Windows.Controls.PasswordBox
    Friend WithEvents spValidating As System.Windows.Controls.StackPanel
    Friend WithEvents tbkFetchingMachine As System.Windows.Controls.TextBlock
    Friend WithEvents pgrValidating As System.Windows.Controls.ProgressBar
    Friend WithEvents lblStatus As System.Windows.Controls.Label
    Friend WithEvents acstxtTrackingStatus As System.Windows.Controls.AccessText
    Friend WithEvents btnStatusClose As System.Windows.Controls.Button
    Friend WithEvents btnPlay As System.Windows.Controls.Button
    Friend WithEvents lblSubscription As System.Windows.Controls.Label
    Friend WithEvents cmbSubscription As System.Windows.Controls.ComboBox
    Friend WithEvents grpAdd As System.Windows.Controls.GroupBox
    Friend WithEvents tvwdomainname As System.Windows.Controls.TreeView
    Friend WithEvents spDomain As System.Windows.Controls.StackPanel
    Friend WithEvents btnADServer As System.Windows.Controls.Button
    Friend WithEvents btnHyperV As System.Windows.Controls.Button
    Friend WithEvents grdLiveMonitor As System.Windows.Controls.Grid
    Friend WithEvents lblPanelHeader As System.Windows.Controls.Label
    Friend WithEvents Host As System.Windows.Forms.Integration.WindowsFormsHost
    ''' <summary>
    ''' This is a Windows Forms control, so it shows in this WPF window only as a WindowsFormsHost
    ''' child; its Value is a Decimal.
    ''' </summary>
    Friend WithEvents nudCounterInterval As System.Windows.Forms.NumericUpDown
    Friend WithEvents cbTimer As System.Windows.Controls.ComboBox
    Friend WithEvents lvwCounter As System.Windows.Controls.ListView
    Friend WithEvents gvwCounter As System.Windows.Controls.GridView
    Friend WithEvents spAlert As System.Windows.Controls.StackPanel
    Friend WithEvents btnAlertClose As System.Windows.Controls.Button
    Friend WithEvents btnProperty As System.Windows.Controls.Button

#End Region

End Class
