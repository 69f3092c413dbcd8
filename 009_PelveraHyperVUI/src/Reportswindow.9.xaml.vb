Imports System.Windows.Threading
Imports System.Management.Automation
Imports Pelvera.Hyper_V.DomainScanner
Imports System.DirectoryServices
Imports Microsoft.VisualBasic
Imports DomainScanner
Imports System.Data.SqlClient
Imports System.ComponentModel.DataAnnotations
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports Pelvera.Hyper_V.Monitor.Analyzer
Imports Forms = System.Windows.Forms
Imports Pelvera.Hyper_V.Reporter.Analyzer
Imports ScanReport = Pelvera.Hyper_V.Reporter.Analyzer.Scan
Imports System.Windows.Forms.Integration
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Controls.DataVisualization
Imports Pelvera.Management.Hyper_V
Imports Pelvera.Hyper_V.Monitor.Analyzer.Monitor
Imports Pelvera.Hyper_V.Monitor.Analyzer.Monitor.MonitorScan
Imports Pelvera.Hyper_V.Monitor.Analyzer.MonitorTaskScheduler
Imports Pelvera.Hyper_V.Reporter.Analyzer.Reports

Partial Public Class Reportswindow
    Inherits System.Windows.Controls.UserControl
    Implements IActions

    ''' <summary>
    ''' WithEvents lets Handles clauses follow the field, so assigning a different control moves the
    ''' handlers to it, and Nothing leaves them unattached.
    ''' </summary>
    Friend WithEvents WJ79B As System.Windows.Controls.Image

    Friend WithEvents eqv As System.Windows.Controls.Primitives.Popup

    Friend WithEvents eqw As System.Windows.Controls.TextBlock

    Friend WithEvents eqx As System.Windows.Controls.TextBox

    ''' <summary>
    ''' PasswordBox.Password is not a dependency property, so the entered text cannot come through a
    ''' data binding and has to be read from this field in code.
    ''' </summary>
    Friend WithEvents eqy As System.Windows.Controls.PasswordBox

    Friend WithEvents gtK7A As System.Windows.Controls.Label

    ''' <summary>
    ''' System.Windows.Forms is also imported, so short names such as Button, Label, TextBox and
    ''' ComboBox would be ambiguous; keep the fully qualified WPF type names.
    ''' </summary>
    Friend WithEvents KvbJf As System.Windows.Controls.Button

    Friend WithEvents eqz As System.Windows.Controls.Button

    Friend WithEvents era As System.Windows.Controls.StackPanel

    Friend WithEvents erb As System.Windows.Controls.TextBlock

    Friend WithEvents erc As System.Windows.Controls.ProgressBar

    Friend WithEvents erd As System.Windows.Controls.Button

    Friend WithEvents lFSN5Z As System.Windows.Controls.Button

    Friend WithEvents ere As System.Windows.Controls.TreeView

    Friend WithEvents v1X3W As System.Windows.Controls.TreeViewItem

    Friend WithEvents mobP2Z As System.Windows.Controls.Button

    Friend WithEvents erf As System.Windows.Controls.TabControl

    Friend WithEvents erg As System.Windows.Controls.TabItem

    Friend WithEvents y4hmnZ As System.Windows.Controls.Button

    Friend WithEvents erh As System.Windows.Controls.Button

    Friend WithEvents kesz7Z As System.Windows.Controls.Button

    Friend WithEvents eri As System.Windows.Controls.Button

    Friend WithEvents KDisd As System.Windows.Controls.Button

    Friend WithEvents erj As System.Windows.Controls.ListView

    Friend WithEvents erk As System.Windows.Controls.GridView

    Friend WithEvents erl As System.Windows.Controls.ListView

    Friend WithEvents erm As System.Windows.Controls.GridView

    Friend WithEvents ern As System.Windows.Controls.Grid

    Friend WithEvents ScP57Z As System.Windows.Controls.TabItem

    Friend WithEvents pJw9i As System.Windows.Controls.Label

    Friend WithEvents ero As System.Windows.Controls.ComboBox

    Friend WithEvents erp As System.Windows.Controls.Label

    Friend WithEvents erq As System.Windows.Controls.ComboBox

    Friend WithEvents err As System.Windows.Controls.Label

    Friend WithEvents ers As System.Windows.Controls.ComboBox

    Friend WithEvents j3nJt As System.Windows.Controls.Button

    Friend WithEvents ert As System.Windows.Controls.Button

    ''' <summary>
    ''' These are WPF Toolkit Data Visualization charts, not Windows Forms charts, so their series
    ''' and axes follow the WPF toolkit's object model.
    ''' </summary>
    Friend WithEvents eru As System.Windows.Controls.DataVisualization.Charting.Chart

    Friend WithEvents erv As System.Windows.Controls.DataVisualization.Charting.Chart

    Friend WithEvents erw As System.Windows.Controls.DataVisualization.Charting.Chart

    Friend WithEvents X6eTO As System.Windows.Controls.DataVisualization.Charting.Chart

    Friend WithEvents erx As System.Windows.Controls.DataVisualization.Charting.Chart

End Class
