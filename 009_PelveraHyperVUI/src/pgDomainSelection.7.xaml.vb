Imports System.Windows.Controls
Imports System.Data.SqlClient
Imports Pelvera.Windows.Application
Imports WinForms = System.Windows.Forms
Imports System.Threading.Thread
Imports Hyper_V_Suite_Common.General_Common
Imports Hyper_V_Suite_Common.FrameworkCommon
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mVariables
Imports Pelvera.Diagnostics.Hyper_V
Imports System.Net.NetworkInformation
Imports CheckBox = System.Windows.Controls.CheckBox
Imports System.Management
Imports Microsoft.Win32
Imports System.Windows.Media.Effects
Imports Pelvera.DirectoryServices
Imports System.DirectoryServices
Imports Pelvera.Administration.Hyper_V
Imports Pelvera.ReportServices.Hyper_V
Imports Pelvera.Hyper_V.Common

Partial Public Class pgDomainSelection
    Inherits System.Windows.Controls.Page


End Class
