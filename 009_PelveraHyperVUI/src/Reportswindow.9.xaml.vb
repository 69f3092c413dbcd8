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

End Class
