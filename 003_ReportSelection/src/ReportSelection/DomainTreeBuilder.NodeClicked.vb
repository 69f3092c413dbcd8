Namespace ReportSelection
Partial Module DomainTreeBuilder
    ''' <summary>
    ''' Builds the report a report form shows for its selected tab and node: the form's selected
    ''' tree node gives the domain and host, then ShowReport fills the form's grid from the stored
    ''' report or a new scan. ReportGenerated and ReportStatus come back from ShowReport.
    ''' </summary>
    Public Sub NodeClicked(ByRef AFrm As Object, ByVal ABForced As Boolean, ByRef ReportGenerated As String, ByRef ReportStatus As String, ByVal ABShowDialog As Boolean)
        GObj_DataHandler.ParentForm = AFrm
        If AFrm.tvwEnterprise.SelectedNode IsNot Nothing Then SetNodeSel(AFrm.tvwEnterprise.SelectedNode)
        ShowReport(ABForced, ABShowDialog, ReportGenerated, ReportStatus)
    End Sub

    ''' <summary>
    ''' The same for the report list of ReportWindowCntrl (lstView): the domain and host come as
    ''' names (a blank domain keeps the ones already set), then ShowReport1 fills the list.
    ''' </summary>
    Public Sub NodeClicked1(ByRef AFrm As Object, ByVal ABForced As Boolean, ByRef ReportGenerated As String, ByRef ReportStatus As String, ByVal ABShowDialog As Boolean, ByVal strDomainName As String, ByVal strHostName As String)
        If Not String.IsNullOrEmpty(strDomainName) Then SetNodeSel(strDomainName, strHostName, AFrm)
        ShowReport1(ABForced, ABShowDialog, ReportGenerated, ReportStatus)
    End Sub
End Module
End Namespace

Namespace ReportSelection
Partial Module DomainTreeBuilder
    ''' <summary>The SMTP password kept in EmailSettings.xml with the server and sender.</summary>
    Public AddtoPassword As String
    ''' <summary>Extension of the product's Jet database files (ARKInfo.src).</summary>
    Public Const SourceFileExtension As String = ".src"

    ' Opens the database at strDBName (an Access file, or the SQL catalog on the SQL back end).
    Private Function OpenBackEnd(ByRef objConn As Object, ByVal strMdbPath As String, ByVal strSqlDb As String) As Boolean
        If ADConnectionManager.BackEndDatabase = 0 Then
            objConn = CreateObject("ADODB.Connection")
            Return OpenConnection(objConn, strMdbPath)
        End If
        Return OpenDBConnectionEx(objConn, strSqlDb)
    End Function

    ' Runs a query with one text parameter and returns the recordset.
    Private Function QueryWithParameter(ByVal objConn As Object, ByVal strQuery As String, ByVal strValue As String) As Object
        Dim objCmd As Object = CreateObject("ADODB.Command")
        objCmd.ActiveConnection = objConn
        objCmd.CommandText = strQuery
        objCmd.Parameters.Append(objCmd.CreateParameter("p1", 202, 1, 255, strValue))
        Return objCmd.Execute()
    End Function

    ''' <summary>
    ''' Adds the hosts of one domain from tblADServers (as ShowStatusEnumerationCombo stores them)
    ''' to the combo, each once. The domain is ANodeDomain when ABWithRoot is set and ANodeDomain
    ''' is not Nothing, otherwise AStr_DomainName.
    ''' </summary>
    Public Sub AddComboItems(ByRef cboReference As ComboBox, ByRef ANodeDomain As String, ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)
        Dim objConn As Object = Nothing, objRs As Object
        Dim strDomain As String = If(ABWithRoot And ANodeDomain IsNot Nothing, ANodeDomain, AStr_DomainName)
        Try
            If OpenBackEnd(objConn, mGlob.CurrentPath("ARKMain.lst", True), ADConnectionManager.GetSQLDBName()) Then
                objRs = QueryWithParameter(objConn, "Select [Host Name] from " & If(ADConnectionManager.BackEndDatabase = 0, "tblADServers", "[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers]") & " where DomainName = ?", strDomain)
                Do While Not objRs.EOF
                    If Not cboReference.Items.Contains(objRs("Host Name").Value) Then cboReference.Items.Add(objRs("Host Name").Value)
                    objRs.MoveNext()
                Loop
                objRs.Close()
                objConn.Close()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "ARKWE-Main-mGlob", "AddComboItems")
        End Try
    End Sub

    ''' <summary>
    ''' Lays a report form out around its splitter: the tree takes the width left of the splitter
    ''' (APanelLeft) and the report tabs take the rest of the form.
    ''' </summary>
    Public Sub SetWidth(ByRef AFrm As Object, ByVal APanelLeft As Integer)
        AFrm.tvwEnterprise.Width = APanelLeft
        AFrm.tabMode.Left = APanelLeft + AFrm.PannelRes.Width
        AFrm.tabMode.Width = Math.Max(AFrm.ClientSize.Width - AFrm.tabMode.Left, 0)
    End Sub

    ''' <summary>
    ''' The hosts picked for a report in the host-selection dialog (tblHostsListForObjectEnum of
    ''' the Reports database), added to colHosts each once.
    ''' </summary>
    Public Sub LoadHostNamesForReport(ByVal strReportName As String, ByRef colHosts As List(Of String))
        Dim objConn As Object = Nothing, objRs As Object
        Try
            If OpenBackEnd(objConn, GObj_DataHandler.DbName("Reports"), GObj_DataHandler.SingleSQLDbName("Reports")) Then
                objRs = QueryWithParameter(objConn, "Select [Host Name] from [" & ADConnectionManager.GetSQLTablesName() & If(ADConnectionManager.BackEndDatabase = 0, "", GObj_DataHandler.GetTableResName("Reports")) & "tblHostsListForObjectEnum] where [Report Name] = ?", strReportName)
                Do While Not objRs.EOF
                    If Not colHosts.Contains(objRs("Host Name").Value) Then colHosts.Add(objRs("Host Name").Value)
                    objRs.MoveNext()
                Loop
                objRs.Close()
                objConn.Close()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "ARKWE-Main-mGlob", "LoadHostNamesForReport")
        End Try
    End Sub

    ''' <summary>
    ''' True when some host has no status row for the report (strReportKey such as
    ''' "Reports-Enumeration-Shares") in strDBName, so it still has to be enumerated.
    ''' </summary>
    Public Function AnyHostMissingStatus(ByVal colHosts As List(Of String), ByVal strReportKey As String, ByVal strDBName As String) As Boolean
        Dim strReportName As String = Mid(strReportKey, InStr(strReportKey, "-") + 1)
        Dim objConn As Object = Nothing, objRs As Object
        Dim strTable As String = If(ADConnectionManager.BackEndDatabase = 0, "tblStatus", "[" & ADConnectionManager.GetSQLTablesName() & "BRtblStatus]")
        Try
            If Not OpenBackEnd(objConn, strDBName, strDBName) Then Return True
            For Each strHost As String In colHosts
                Dim objCmd As Object = CreateObject("ADODB.Command")
                objCmd.ActiveConnection = objConn
                objCmd.CommandText = "Select [Src] from " & strTable & " where [Src] = ? and [ReportName] = ?"
                objCmd.Parameters.Append(objCmd.CreateParameter("p1", 202, 1, 255, "\\" & strHost))
                objCmd.Parameters.Append(objCmd.CreateParameter("p2", 202, 1, 255, strReportName))
                objRs = objCmd.Execute()
                Dim blnMissing As Boolean = objRs.EOF
                objRs.Close()
                If blnMissing Then objConn.Close() : Return True
            Next
            objConn.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "ARKWE-Main-mGlob", "AnyHostMissingStatus")
            Return True
        End Try
        Return False
    End Function
End Module
End Namespace
