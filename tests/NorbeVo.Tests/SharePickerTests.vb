''' <summary>The share picker (NorbeVo.frmEnterpriseWithShare) opened the way frmShareProfile opens it to add servers' shares.</summary>
<Collection("NorbeVo")>
Public Class SharePickerTests

    Private Shared Function PermissionSearch() As ARKWECommon.SearchInfo
        Return New ARKWECommon.SearchInfo With {.IsPermissionsReport = True, .ReportID = "Report277", .ReportName = "Report277", .OperationMode = True,
            .HostSelectionDescriptionType = ARKWECommon.SearchInfo.PowerExportActionEnum.SelectServers, .IsSearchReport = True, .EnumObjectType = "1"}
    End Function

    ''' <summary>The rows of a query on the TempScheduleInfo store, their fields joined by "|".</summary>
    Private Shared Function TempScheduleRows(ByVal sql As String) As List(Of String)
        Dim result As New List(Of String)
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & New WelraTor.DataHandler().DbName("TempScheduleInfo"))
        Dim rs As Object = cn.Execute(sql)
        Do While Not rs.EOF
            Dim fields As New List(Of String)
            For i As Integer = 0 To rs.Fields.Count - 1
                fields.Add(rs(i).Value)
            Next
            result.Add(String.Join("|", fields))
            rs.MoveNext()
        Loop
        cn.Close()
        Return result
    End Function

    ''' <summary>Runs a statement on one of the data folder's stores.</summary>
    Private Shared Sub Execute(ByVal store As String, ByVal sql As String)
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & New WelraTor.DataHandler().DbName(store))
        cn.Execute(sql)
        cn.Close()
    End Sub

    <Fact>
    Public Sub OpensAndCancelClosesIt()
        Using data As New DataFolder()
            Dim picker As New NorbeVo.frmEnterpriseWithShare With {.gobjReportInfo = PermissionSearch()}
            ' Cancel once the form's own Activated handler (added first, so run first) has filled the tree.
            Dim activated As Boolean
            AddHandler picker.Activated, Sub() activated = True
            DataFolder.WhenOpen(Of NorbeVo.frmEnterpriseWithShare)(Sub(f) f.cmdCancel.PerformClick(), Function() activated)
            Assert.Equal(DialogResult.Cancel, picker.ShowDialog())
            ' Load read no saved host option for the report: the network tree option is on.
            Assert.True(picker.optScanOption0.Checked)
            ' Activated filled the tree: the scan profiles (none saved) above the domains, whose
            ' list is read through NetAPI, which cannot run here and is logged.
            Assert.Equal({"Scan Profiles (Computers)"}, picker.tvwEnterprise.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
            Assert.Contains("GetDomainList", data.Log)
        End Using
    End Sub

    ''' <summary>A domain already in the domain list is drawn in the tree.</summary>
    <Fact>
    Public Sub AListedDomainIsDrawnInTheTree()
        Using data As New DataFolder()
            Call New WelraTor.DataHandler With {.GStr_Path = data.UserData & "\"}.CheckDb("DomainList")
            Execute("DomainList", "Insert into tblDomains (DomainName) values ('ARKWE')")
            Using picker As New NorbeVo.frmEnterpriseWithShare With {.gobjReportInfo = PermissionSearch()}
                picker.FillTreeWithDomainsEX(picker.tvwEnterprise, False, False, "unchecked", False)
                Assert.True(picker.tvwEnterprise.Nodes.ContainsKey("ARKWE"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub OkWithoutReportInfoIsLoggedAndKeepsTheDialogOpen()
        Using data As New DataFolder()
            Dim picker As New NorbeVo.frmEnterpriseWithShare With {.gobjReportInfo = PermissionSearch()}
            Dim result As DialogResult = DialogResult.Abort
            DataFolder.WhenOpen(Of NorbeVo.frmEnterpriseWithShare)(Sub(f)
                                                Dim info As ARKWECommon.SearchInfo = f.gobjReportInfo
                                                f.gobjReportInfo = Nothing
                                                f.cmdOK.PerformClick()
                                                result = f.DialogResult
                                                ' Closing reads it again.
                                                f.gobjReportInfo = info
                                                f.cmdCancel.PerformClick()
                                            End Sub)
            picker.ShowDialog()
            Assert.Equal(DialogResult.None, result)
            Assert.Contains("frmEnterpriseWithShare-CmdOkClick", data.Log)
        End Using
    End Sub

    ''' <summary>A domain's scan option saved twice leaves one row, the second option.</summary>
    <Fact>
    Public Sub ADomainsScanOptionIsStoredOnceAndReplaced()
        Using data As New DataFolder()
            Using picker As New NorbeVo.frmEnterpriseWithShare With {.gobjReportInfo = PermissionSearch()}
                picker.SetDomainScanOption("ARKWE", 0S, "Report277", "", True)
                picker.SetDomainScanOption("ARKWE", 1S, "Report277", "", True)
            End Using
            Assert.Equal({"Report277|1"}, TempScheduleRows("Select [Report Name], [Scan Option] from [tblDomainScanOption] where DomainName = 'ARKWE'"))
        End Using
    End Sub

    ''' <summary>A domain's checked hosts saved twice leave only the second set.</summary>
    <Fact>
    Public Sub ADomainsCheckedHostsReplaceItsStoredHostList()
        Using data As New DataFolder()
            Using picker As New NorbeVo.frmEnterpriseWithShare With {.gobjReportInfo = PermissionSearch()}
                Dim save As Reflection.MethodInfo = GetType(NorbeVo.frmEnterpriseWithShare).GetMethod("FillTreeWithDomains", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                For Each hosts As String() In {New String() {"SRV01", "SRV02"}, New String() {"SRV03"}}
                    Dim col As New Collection
                    For Each host As String In hosts
                        col.Add(host)
                    Next
                    save.Invoke(picker, New Object() {"ARKWE", col})
                Next
            End Using
            Assert.Equal({"SRV03"}, TempScheduleRows("Select [Host Name] from [tblDomainSummaryHostsList] where DomainName = 'ARKWE'"))
        End Using
    End Sub

    ''' <summary>A scheduled domain scanned host by host checks its stored hosts in the tree.</summary>
    <Fact>
    Public Sub AScheduledDomainChecksItsStoredHosts()
        Using data As New DataFolder()
            Using picker As New NorbeVo.frmEnterpriseWithShare With {.gobjReportInfo = PermissionSearch()}
                Dim host As TreeNode = picker.tvwEnterprise.Nodes.Add("ARKWE", "ARKWE").Nodes.Add("DARKWE\SRV01", "SRV01")
                picker.SetDomainScanOption("ARKWE", 1S, "Report277", "", True)
                Execute("TempScheduleInfo", "Insert into tblDomainSummaryHostsList (DomainName, [Host Name]) values ('ARKWE', 'SRV01')")
                Execute("TempScheduleInfo", "Insert into tblSchedules ([Src Name], [STab]) values ('ARKWE', 'Report277')")
                Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
                GetType(NorbeVo.frmEnterpriseWithShare).GetMethod("SelectScheduledDomains", flags).Invoke(picker, New Object() {picker.tvwEnterprise, "Report277", True})
                Assert.True(host.Checked)
            End Using
        End Using
    End Sub
End Class
