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
