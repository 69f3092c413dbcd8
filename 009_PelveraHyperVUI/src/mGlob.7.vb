' Three public functions hand a query-backed report to an external mail or export component,
' choosing between an Access file and SQL Server by ADConnectionManager.BackEndDatabase. The two
' email functions clean the report name, build a Mailer from licence flags, a record limit and
' saved column settings, add header lines, and open the mail dialog. When that dialog returns 0 or
' 2, they store the SMTP server and sender. The export function builds a header dictionary and a
' ReportServices.Main object, runs one export per listed query or else the single query, then
' calls EndCustomExportprocess. Each function logs failures through WriteToLog and assigns its
' Boolean result in Finally.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports CommonUtilities
Imports Pelvera.ReportServices
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic

Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Management
Imports System.Windows
Imports System.Collections.Generic
Imports ARKWE_Hyper_V.Configuration
Imports System.Linq
Imports Pelvera.DirectoryServices
Imports ARKWE_Hyper_V.Controls
Imports System.Net.Mail
Imports System.Data.SqlClient.SqlConnection
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports PelveRa.Windows.Application
Imports Pelvera.Hyper_V.ReportAnalyzer
Imports Hyper_V_Suite_Common

Partial Public Module mGlob

    ''' <summary>
    ''' Emails a report from the reporting area. The eval flag comes from Valuestore after
    ''' CheckEval, and the record limit comes from WindowsEvalLimit. The report name is cleaned
    ''' twice: once before it reaches the Mailer constructor and once more before it becomes the
    ''' "Report Name" header.
    ''' </summary>
    Public Function EmailReportViewerDataEXUpdatedForReports(ByVal strReportName As String, ByVal strQuery As String, ByVal strDBFullPath As String, Optional ByVal FieldDisplayName As String = "", Optional ByVal strDomainName As String = "", Optional ByVal strHostName As String = "", Optional ByVal isregistryreport As Boolean = False, Optional ByVal IsPermissionReport As Boolean = False, Optional ByVal ReportGeneratedDate As String = Nothing, Optional ByVal StrHostMachine As String = Nothing, Optional ByVal FrmVmSettings As Boolean = False, Optional ByVal strVMName As String = Nothing) As Boolean
        Dim conn As OleDbConnection = Nothing
        Dim oleDBADapter As OleDbDataAdapter = Nothing
        Dim dataset As DataSet, sqlAdapter As SqlDataAdapter, sqlConnection As SqlConnection = Nothing
        Dim MailToAddress As String = String.Empty
        Dim booEvalVersion As Boolean
        Dim intCurString As Short
        Dim Ssid As Object
        Dim vDATA As Object
        Dim licenseInfo As CommonProject.LicenseInfo = New CommonProject.LicenseInfo
        Dim mailer As Pelvera.DirectoryServices.Mailer
        Dim strSafeReportName As String = ""
        Dim b_Reports As Boolean
        Dim sender As String()
        Dim setstringcolumns As String = String.Empty
        Dim strtopcount As String = String.Empty
        Dim MyDict As Dictionary(Of String, String)
        Try
            'Added to check the license type for the task iwdp-400
            '***************************
            licenseInfo.CheckEval(False, "Windows", "9.0")
            ' The eval flag is read from Valuestore only after CheckEval has run, and it is passed
            ' to the Mailer constructor as booEvalVersion.
            If CommonProject.Valuestore.gVssEvalType = CommonProject.Valuestore.VSSEvalType.VssEvalTypeEval Then
                booEvalVersion = True
            Else
                booEvalVersion = False
            End If
            '***************************
            'End of the check license type

            strSafeReportName = strReportName
            ' An empty query leaves through Exit Try, so only Finally runs. No cursor change
            ' happens, no mailer is built, and intCurString is still zero, so the result is False.
            If ISEmpty(strQuery) Then Exit Try
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor


            ' Replaces path and wildcard characters with underscores, so the name handed to the
            ' mailer carries none of the characters Windows forbids in file names. Each "<" and
            ' each ">" is replaced on its own.
            If strSafeReportName.Contains("/") Or strSafeReportName.Contains("\") Or strSafeReportName.Contains("|") Or strSafeReportName.Contains("<") Or strSafeReportName.Contains(">") Or strSafeReportName.Contains("*") Or strSafeReportName.Contains("?") Or strSafeReportName.Contains(":") Or strSafeReportName.Contains("""") Then
                ' Worked example: "Hosts/VM: A?" becomes "Hosts_VM_ A_". The replacements only run
                ' when at least one listed character is present.
                strSafeReportName = strSafeReportName.Replace("/", "_")
                strSafeReportName = strSafeReportName.Replace("\", "_")
                strSafeReportName = strSafeReportName.Replace("|", "_")
                strSafeReportName = strSafeReportName.Replace("<", "_")
                strSafeReportName = strSafeReportName.Replace(">", "_")
                strSafeReportName = strSafeReportName.Replace("*", "_")
                strSafeReportName = strSafeReportName.Replace("?", "_")
                strSafeReportName = strSafeReportName.Replace(":", "_")
                strSafeReportName = strSafeReportName.Replace("""", "_")
            End If
            ' GetPreviousSettings receives the two empty strings, and whatever they hold
            ' afterwards goes to the Mailer constructor as the column and top-count settings.
            Call GetPreviousSettings(setstringcolumns, strtopcount)
            '****************
            Dim lngReportCount As Long
            Dim count As String = ""
            count = CommonProject.Valuestore.WindowsEvalLimit
            ' Maps the eval limit text to a count: "Unlimited" gives -1, any other non-empty text
            ' is converted, and an empty value falls back to 10.
            If count = "Unlimited" Then
                lngReportCount = -1
            ElseIf Not ISEmpty(count) Then
                ' With Option Strict Off the string converts implicitly, so "25" becomes 25.
                ' Non-numeric text throws InvalidCastException, which lands in Catch and is
                ' logged.
                lngReportCount = count
            Else
                lngReportCount = 10
            End If
            '****************
            Dim AppName As String = "Admin Report Kit for Windows Enterprise"
            Dim ProductCodeInternal As String = "ARKWE"
            Dim strProductVersion As String = "9.0"
            Dim strTempReport As String = strSafeReportName
            Dim strErrorLogLabel As String = ""
            ' CurrentPath is called once with an empty name and once with the log file name, and
            ' both results are passed to the Mailer constructor.
            Dim strErrorpath As String = CurrentPath(strErrorLogLabel, True)
            Dim strErrorLogFileNewRep As String = "ARKWEHyperVErrorLog.Log"
            Dim strErrorPathNew As String = CurrentPath(strErrorLogFileNewRep, True)
            ' The constructor gets the name after the underscore pass but before the hyphen pass
            ' below, so strTempReport and the "Report Name" header can differ. For example, "A=B"
            ' reaches the constructor unchanged but appears as "A-B" in the header.
            mailer = New Pelvera.DirectoryServices.Mailer(AppName, ProductCodeInternal, strProductVersion, strTempReport, strErrorpath, strErrorPathNew, booEvalVersion, lngReportCount, setstringcolumns, strtopcount)
            ' The pass above has already turned every ":" and "/" into "_", so only "=" still
            ' changes here. For example, "Disk:C=Free" ends as "Disk_C-Free".
            strSafeReportName = strSafeReportName.Replace(":", "-")
            strSafeReportName = strSafeReportName.Replace("/", "-")
            strSafeReportName = strSafeReportName.Replace("=", "-")
            mailer.AddReportHeader("Report Name", strSafeReportName)
            ' Each header line is added only when its value is non-empty, and headers appear in
            ' the order they are added here.
            If Not String.IsNullOrEmpty(ReportGeneratedDate) Then
                mailer.AddReportHeader("Generated on", ReportGeneratedDate)
            End If

            'Add Server/Host/VM name while emailing reports (iwdp-754)
            '****************
            If Not String.IsNullOrEmpty(strDomainName) Then
                mailer.AddReportHeader("Domain ", strDomainName)
            End If
            If Not String.IsNullOrEmpty(strHostName) Then
                mailer.AddReportHeader("Server ", strHostName)
            End If
            ' StrHostMachine gets its own "Host " header, separate from the "Server " header used
            ' for strHostName. The trailing spaces are part of the label text.
            If Not String.IsNullOrEmpty(StrHostMachine) Then
                mailer.AddReportHeader("Host ", StrHostMachine)
            End If
            If Not String.IsNullOrEmpty(strVMName) Then
                mailer.AddReportHeader("Virtual Machine ", strVMName)
            End If
            '****************

            If FrmVmSettings = True Then
                MyDict = New Dictionary(Of String, String)
                With MyDict
                    .Add("Memory", "Bisque")
                    .Add("Processor", "Bisque")
                    .Add("Network", "Bisque")
                    .Add("Replication", "Bisque")
                    .Add("Hard Disk", "Bisque")
                    .Add("Integration Services", "Bisque")
                    .Add("DVD Drives", "Bisque")
                    .Add("SnapShots", "Bisque")
                End With
            End If

            Dim mailReturnValue As Integer
            ' For Access, strDBFullPath is the database file. For SQL Server, it is passed along
            ' with the connection manager's server name, auth mode and credentials.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.AccessDatabase Then
                mailReturnValue = mailer.ShowEmailDialogForMDB(strQuery, strDBFullPath, FrmVmSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, MyDict, "", "", Nothing, gstrReportsLicenseType)
            Else
                mailReturnValue = mailer.ShowEmailDialog(strQuery, ADConnectionManager.CurrentAuthMode, strDBFullPath, ADConnectionManager.SQLServerName, ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword, FrmVmSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, MyDict, "", "", gstrReportsLicenseType)
            End If

            ' Settings are saved only for return codes 0 and 2, and only when the dialog leaves a
            ' non-empty FromAddress. Any other code stores nothing.
            If mailReturnValue = 2 Or mailReturnValue = 0 Then
                If Not String.IsNullOrEmpty(mailer.FromAddress) Then
                    Call StoreConfigSettings(mailer.SMTPServerName, mailer.FromAddress)
                End If
            End If
        Catch
            ' The untyped Catch reads Err, which VB fills from the caught exception. Resetting
            ' intCurString makes the result False after any failure.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "EmailReportViewerDataEXUpdatedForReports")
            intCurString = 0
        Finally
            If Not mailer Is Nothing Then mailer = Nothing
            ' The result is assigned in Finally so that every path, including Exit Try and caught
            ' errors, sets it.
            EmailReportViewerDataEXUpdatedForReports = IIf(intCurString <> 0, True, False)
            dataset = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Exports a report for the analyzer area. objExportSettings is passed ByRef, and its
    ''' SQLQueryList can gain strQuery below, so the caller sees that entry afterwards.
    ''' </summary>
    Public Function ExportReportUsingReportServicesForAnalyzer(ByRef objExportSettings As ARKWECommon.ExportSettingsInfo, ByVal strDatabaseName As String, ByVal strQuery As String, Optional ByVal FrmVMSettings As Boolean = False, Optional ByVal grdData As DataTable = Nothing) As Boolean
        Dim ObjSQLExp As Hyper_V_Suite_Common.SQLExportInfo = Nothing
        Dim objExport As Pelvera.ReportServices.Main = Nothing
        Dim blnEvalVersion As Boolean
        Dim blnReturn As Boolean = False
        Dim dictionary As Dictionary(Of String, String) = Nothing
        Dim retunvalue As Object = Nothing
        Dim MyDict As Dictionary(Of String, String) = Nothing
        Try
            Cursor.Current = Cursors.WaitCursor

            'Added to check the license type for the task iwdp-400
            '***************************
            If gVssAnalyzerEvalType = VSSEvalType.VssEvalTypeEval Then
                blnEvalVersion = True
            Else
                blnEvalVersion = False
            End If
            '***************************
            'End of the check license type

            MyDict = New Dictionary(Of String, String)
            With MyDict
                ' MyDict holds the header lines, keyed by label, and is handed to the
                ' ReportServices.Main constructor rather than added one by one.
                .Add("Summarize Report Name ", objExportSettings.ReportName)
                If Not String.IsNullOrEmpty(objExportSettings.ReportGenerateDate) Then
                    .Add("Generated on", objExportSettings.ReportGenerateDate)
                End If
                ' At most one of Domain and Server is added, and Domain wins. For example,
                ' DomainName "corp" with ServerName "srv1" gives only "Domain ". A DomainName of
                ' Nothing compares equal to "" in VB, so it takes the Server branch.
                If Not String.IsNullOrEmpty(objExportSettings.DomainName) Or Not String.IsNullOrEmpty(objExportSettings.ServerName) Then
                    If objExportSettings.DomainName <> "" Then
                        .Add("Domain ", objExportSettings.DomainName)
                    Else
                        .Add("Server ", objExportSettings.ServerName)
                    End If
                End If
                If Not String.IsNullOrEmpty(objExportSettings.HostName) Then
                    .Add("Host Name", objExportSettings.HostName)
                End If
                If Not String.IsNullOrEmpty(objExportSettings.VMName) Then
                    .Add("VM Name", objExportSettings.VMName)
                End If
            End With



            ' dictionary, which holds section colors, is separate from MyDict, which holds
            ' headers. It stays Nothing unless FrmVMSettings is true.
            If FrmVMSettings = True Then
                dictionary = New Dictionary(Of String, String)
                With dictionary
                    .Add("Memory", "Bisque")
                    .Add("Processor", "Bisque")
                    .Add("Network", "Bisque")
                    .Add("Replication", "Bisque")
                    .Add("Hard Disk", "Bisque")
                    .Add("Integration Services", "Bisque")
                    .Add("DVD Drives", "Bisque")
                    .Add("SnapShots", "Bisque")
                End With
            End If

            ' The constructor receives retunvalue, the header dictionary, the analyzer record
            ' limit, "HTML" and the analyzer licence type. The same retunvalue is then passed to
            ' every export call and to EndCustomExportprocess.
            objExport = New Pelvera.ReportServices.Main("Admin Report Kit for Windows Enterprise", "ARKWE", "9.0", CurrentPath("", True), CurrentPath("ARKWEHyperVErrorLog.Log", True), blnEvalVersion, objExportSettings.ReportName, "", retunvalue, MyDict, gstrAnalyzerRecordLimit, "HTML", False, 0, gstrAnalyzerLicenseType, FrmVMSettings)

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.AccessDatabase Then
                ' When SQLQueryListExpEmail has entries, each query is exported in turn and
                ' strQuery is not used, so two entries mean two calls. An empty list exports
                ' strQuery alone.
                If objExportSettings.SQLQueryListExpEmail.Count > 0 Then
                    For Each strQuery1 As String In objExportSettings.SQLQueryListExpEmail
                        objExport.ExportReportsInteractivewithMDB(retunvalue, strDatabaseName, strQuery1, FrmVMSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, dictionary, "", grdData, False)
                    Next
                Else
                    objExport.ExportReportsInteractivewithMDB(retunvalue, strDatabaseName, strQuery, FrmVMSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, dictionary, "", grdData, False)
                End If
            Else
                ' When the SQL format is selected, data is written through SQLExportInfo instead
                ' of the ReportServices export calls.
                If objExport.IsSQLFormatSelected Then
                    ObjSQLExp = New Hyper_V_Suite_Common.SQLExportInfo()
                    Dim slinfo As String()
                    ' A full licence exports by query list. An eval licence exports the grid
                    ' contents held in objExportSettings.Grd.
                    If blnEvalVersion = False Then
                        ' An empty list with a non-empty strQuery gets strQuery added, giving one
                        ' entry. An empty list with an empty strQuery stays empty, and no query
                        ' export runs.
                        If objExportSettings.SQLQueryList.Count = 0 And Not String.IsNullOrEmpty(strQuery) Then objExportSettings.SQLQueryList.Add(strQuery)
                        If objExportSettings.SQLQueryList.Count > 0 Then
                            ObjSQLExp.ExportTOSQLInInteractiveMode(objExportSettings.ReportName, objExportSettings.SQLQueryList, DateTime.Now.ToString(), "", slinfo)
                        End If
                    Else
                        ObjSQLExp.ExportDataGridContentsToSQL(objExportSettings.Grd, objExportSettings.ReportName, DateTime.Now.ToString(), "", slinfo)
                    End If

                    ' This message appears whenever the SQL branch returns without throwing,
                    ' including when the query list was empty.
                    System.Windows.MessageBox.Show("Report exported successfully.", "ARKWEHyper-V", MessageBoxButton.OK, MessageBoxImage.Information)
                Else
                    If objExportSettings.SQLQueryListExpEmail.Count > 0 Then
                        For Each strQuery1 As String In objExportSettings.SQLQueryListExpEmail
                            objExport.ExportReportsInteractivewithSQL(retunvalue, strQuery1, strDatabaseName, ADConnectionManager.SQLServerName, ADConnectionManager.CurrentAuthMode, ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword, FrmVMSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, dictionary, "", grdData, False)
                        Next
                    Else
                        objExport.ExportReportsInteractivewithSQL(retunvalue, strQuery, strDatabaseName, ADConnectionManager.SQLServerName, ADConnectionManager.CurrentAuthMode, ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword, FrmVMSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, dictionary, "", grdData, False)
                    End If
                End If
            End If
            ' This runs after every branch that did not throw, including the SQL-format path. A
            ' throw skips it and goes to Catch.
            objExport.EndCustomExportprocess(retunvalue, "")
        Catch ex As Exception
            ' Err is filled from ex here, so the logged number and description are those of the
            ' caught exception.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "ExportReportUsingReportServicesForAnalyzer")
            blnReturn = False
        Finally
            retunvalue = Nothing
            If Not objExport Is Nothing Then
                objExport = Nothing
            End If
            MyDict = Nothing
            ' blnReturn is copied to the result in Finally, so the caught-error path also assigns
            ' it.
            ExportReportUsingReportServicesForAnalyzer = blnReturn
        End Try
    End Function
    ''' <summary>
    ''' Analyzer counterpart of the reports email function. It takes the eval flag from
    ''' gVssAnalyzerEvalType and the record limit from gstrAnalyzerRecordLimit, uses its own header
    ''' labels and the analyzer licence type, and adds no header for StrHostMachine.
    ''' </summary>
    Public Function EmailReportViewerDataEXUpdatedForAnalyzer(ByVal strReportName As String, ByVal strQuery As String, ByVal strDBFullPath As String, Optional ByVal FieldDisplayName As String = "", Optional ByVal strDomainName As String = "", Optional ByVal strHostName As String = "", Optional ByVal isregistryreport As Boolean = False, Optional ByVal IsPermissionReport As Boolean = False, Optional ByVal ReportGeneratedDate As String = Nothing, Optional ByVal StrHostMachine As String = Nothing, Optional ByVal FrmVmSettings As Boolean = False, Optional ByVal strVMName As String = Nothing) As Boolean
        Dim conn As OleDbConnection = Nothing
        Dim oleDBADapter As OleDbDataAdapter = Nothing
        Dim dataset As DataSet, sqlAdapter As SqlDataAdapter, sqlConnection As SqlConnection = Nothing
        Dim MailToAddress As String = String.Empty
        Dim booEvalVersion As Boolean
        Dim intCurString As Short
        Dim Ssid As Object
        Dim vDATA As Object
        Dim mailer As Pelvera.DirectoryServices.Mailer
        Dim strSafeReportName As String = ""
        Dim b_Reports As Boolean
        Dim sender As String()
        Dim setstringcolumns As String = String.Empty
        Dim strtopcount As String = String.Empty
        Dim MyDict As Dictionary(Of String, String)
        Try
            'Added to check the license type for the task iwdp-400
            '***************************
            If gVssAnalyzerEvalType = VSSEvalType.VssEvalTypeEval Then
                booEvalVersion = True
            Else
                booEvalVersion = False
            End If
            '***************************
            'End of the check license type

            strSafeReportName = strReportName
            ' An empty query skips straight to Finally, with intCurString still zero, so the
            ' result is False.
            If ISEmpty(strQuery) Then Exit Try
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor


            ' The same nine characters become underscores as in the reports variant. For example,
            ' "VM|Disk*" becomes "VM_Disk_".
            If strSafeReportName.Contains("/") Or strSafeReportName.Contains("\") Or strSafeReportName.Contains("|") Or strSafeReportName.Contains("<") Or strSafeReportName.Contains(">") Or strSafeReportName.Contains("*") Or strSafeReportName.Contains("?") Or strSafeReportName.Contains(":") Or strSafeReportName.Contains("""") Then
                strSafeReportName = strSafeReportName.Replace("/", "_")
                strSafeReportName = strSafeReportName.Replace("\", "_")
                strSafeReportName = strSafeReportName.Replace("|", "_")
                strSafeReportName = strSafeReportName.Replace("<", "_")
                strSafeReportName = strSafeReportName.Replace(">", "_")
                strSafeReportName = strSafeReportName.Replace("*", "_")
                strSafeReportName = strSafeReportName.Replace("?", "_")
                strSafeReportName = strSafeReportName.Replace(":", "_")
                strSafeReportName = strSafeReportName.Replace("""", "_")
            End If
            Call GetPreviousSettings(setstringcolumns, strtopcount)

            Dim AppName As String = "Admin Report Kit for Windows Enterprise"
            Dim ProductCodeInternal As String = "ARKWE"
            Dim strProductVersion As String = "9.0"
            Dim strTempReport As String = strSafeReportName
            Dim strErrorLogLabel As String = ""
            Dim strErrorpath As String = CurrentPath(strErrorLogLabel, True)
            Dim strErrorLogFileNewRep As String = "ARKWEHyperVErrorLog.Log"
            Dim strErrorPathNew As String = CurrentPath(strErrorLogFileNewRep, True)

            ' The analyzer record limit is passed straight through, with none of the
            ' "Unlimited"/empty mapping used in the reports variant.
            mailer = New Pelvera.DirectoryServices.Mailer(AppName, ProductCodeInternal, strProductVersion, strTempReport, strErrorpath, strErrorPathNew, booEvalVersion, gstrAnalyzerRecordLimit, setstringcolumns, strtopcount)
            strSafeReportName = strSafeReportName.Replace(":", "-")
            strSafeReportName = strSafeReportName.Replace("/", "-")
            strSafeReportName = strSafeReportName.Replace("=", "-")
            ' The label here is "Summarize Report Name ", trailing space included, which matches
            ' the key used by the export function's header dictionary.
            mailer.AddReportHeader("Summarize Report Name ", strSafeReportName)
            If Not String.IsNullOrEmpty(ReportGeneratedDate) Then
                mailer.AddReportHeader("Generated on", ReportGeneratedDate)
            End If

            'Add Server/Host/VM name while emailing reports (iwdp-754)
            '****************

            If Not String.IsNullOrEmpty(strDomainName) Then
                mailer.AddReportHeader("Domain ", strDomainName)
            End If
            If Not String.IsNullOrEmpty(strHostName) Then
                ' strHostName is labeled "Host Name " here, whereas the reports variant labels it
                ' "Server ".
                mailer.AddReportHeader("Host Name ", strHostName)
            End If
            If Not String.IsNullOrEmpty(strVMName) Then
                mailer.AddReportHeader("VM Name ", strVMName)
            End If
            '****************

            If FrmVmSettings = True Then
                MyDict = New Dictionary(Of String, String)
                With MyDict
                    .Add("Memory", "Bisque")
                    .Add("Processor", "Bisque")
                    .Add("Network", "Bisque")
                    .Add("Replication", "Bisque")
                    .Add("Hard Disk", "Bisque")
                    .Add("Integration Services", "Bisque")
                    .Add("DVD Drives", "Bisque")
                    .Add("SnapShots", "Bisque")
                End With
            End If

            Dim mailReturnValue As Integer
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.AccessDatabase Then
                mailReturnValue = mailer.ShowEmailDialogForMDB(strQuery, strDBFullPath, FrmVmSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, MyDict, "", "", Nothing, gstrAnalyzerLicenseType)

            Else
                mailReturnValue = mailer.ShowEmailDialog(strQuery, ADConnectionManager.CurrentAuthMode, strDBFullPath, ADConnectionManager.SQLServerName, ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword, FrmVmSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, MyDict, "", "", gstrAnalyzerLicenseType)
            End If

            ' As in the reports variant, only codes 0 and 2 with a non-empty FromAddress store the
            ' SMTP server and sender.
            If mailReturnValue = 2 Or mailReturnValue = 0 Then
                If Not String.IsNullOrEmpty(mailer.FromAddress) Then
                    Call StoreConfigSettings(mailer.SMTPServerName, mailer.FromAddress)
                End If
            End If
        Catch
            ' The error is logged under this function's name, and resetting intCurString makes the
            ' result False.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "EmailReportViewerDataEXUpdatedForAnalyzer")
            intCurString = 0
        Finally
            If Not mailer Is Nothing Then mailer = Nothing
            ' The result is set in Finally, so early exit, success and failure all assign it.
            EmailReportViewerDataEXUpdatedForAnalyzer = IIf(intCurString <> 0, True, False)
            dataset = Nothing
        End Try
    End Function

End Module
