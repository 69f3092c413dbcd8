Imports WelraTor
Imports ARKWECommon
Imports Pelvera.Win
Imports Pelvera.Common.Utilities
Imports Pelvera.Common.Win.Misc
Imports Pelvera.Win.Report
Imports Pelvera.Common.Win.ListView
Imports Pelvera.Common.DateTimeBox
Imports Pelvera.Common.Ribbon
Imports System.Runtime.InteropServices.Marshal
Imports Pelvera.Win.CDialogs
Imports Pelvera.Win.AdminMan.NTFile
Imports System.Drawing.Printing
Imports NorbeVo
Imports CommonProject
Imports VssLic

Partial Friend Class ReportExportForm
    Inherits System.Windows.Forms.Form

#Region "Properties SQL connection,dataset,datatable,OLE Db connect."
#End Region

    Private Sub SaveScanProfileComputers(ByRef strReportCriteria As String, ByVal strDomainCriteria As String, ByRef shCount As Short, ByRef strProfileName As String, ByRef _eBuiltInReportType As ScanProfileType)
        ' Any runtime error logs and jumps to Ending, so the domains after the failing one are
        ' not saved in this call.
        On Error GoTo ErrHandler
        Dim booReturnValue As Boolean
        Dim intCount As Integer
        Dim strComputerListCriteria As String
        Dim strDomainList As Object = Nothing
        Dim strDNSComputerList As Object = Nothing
        Dim strComputerList As Object
        Dim strSQL As String
        strComputerList = Nothing
        strComputerListCriteria = String.Empty

        If GetDomainListForScanProfile(strProfileName, strDomainList, strDNSComputerList, strDomainCriteria) Then
            If Not IsNothing(strDomainList) Then
                ' UBound is late-bound here, so strDomainList must hold an array when it is
                ' not Nothing.
                For intCount = 0 To UBound(strDomainList)
                    booReturnValue = True
                    ' The existing-row check by profile and domain keeps a domain whose
                    ' computers are already stored from being saved a second time. The table
                    ' name is the SQL table prefix, then the table timestamp, then
                    ' tblProfileComputerList.
                    strSQL = "SELECT [Profile Name] FROM [" + ADConnectionManager.GetSQLTablesName() + _dataHandler.Gstr_TableTimeStamp + "tblProfileComputerList] WHERE [Profile Name] = " + Quotes(strProfileName) + " AND DomainName = " + Quotes(strDomainList(intCount))
                    If Not QueryHasRows(strSQL, strReportCriteria) Then
                        booReturnValue = SaveComputerListForScanProfile(strReportCriteria, strProfileName, _eBuiltInReportType, strDomainList(intCount), _dataHandler.Gstr_TableTimeStamp)
                    End If
                Next intCount
            End If
        End If
Ending:
        If Not IsNothing(strDomainList) Then
            strDomainList = Nothing
        End If

        If Not IsNothing(strComputerList) Then
            strComputerList = Nothing
        End If

        Exit Sub
ErrHandler:
        WriteToLogFile(CurrentPath("SELLETOErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "PrepareBuiltinReportData", Nothing)
        ' Resume clears the error and runs the cleanup at Ending before the method returns.
        Resume Ending
    End Sub

End Class
