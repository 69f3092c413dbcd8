Imports System.Xml.Linq

''' <summary>
''' The AD reporter's report lists as ARKWEControl joins them: the list item's Tag (from
''' ARKWEControl.xaml; the WPF control cannot load here) is the report key handed to the wizards
''' and, through BuiltinReportForm (which holds WPF views, so its engine calls are made here as it
''' makes them), to 021's Reports.
''' </summary>
Public Class ReportListTests
    ''' <summary>The Tag of the control's list item that shows this text.</summary>
    Private Shared Function ItemKey(ByVal text As String) As String
        Dim folder As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(folder.FullName, "003_ReportSelection"))
            folder = folder.Parent
        Loop
        Dim xaml As XDocument = XDocument.Load(Path.Combine(folder.FullName, "003_ReportSelection", "src", "ARKWE", "ARKWEControl.xaml"))
        Return (From item In xaml.Descendants() Where item.Name.LocalName = "ListBoxItem" AndAlso item.Descendants().Any(Function(t) CStr(t.Attribute("Text")) = text) Select CStr(item.Attribute("Tag"))).Single()
    End Function

    ''' <summary>The engine as BuiltinReportForm.CollectReport hands it the report key.</summary>
    Private Shared Function Engine(ByVal key As String) As WelraTor.Reports
        MainModule.GObj_DataHandler.GStr_Resource = "Reports"
        MainModule.GObj_DataHandler.GStr_Tab = "Reports-" & key
        Return New WelraTor.Reports With {.GObj_DataHandler = MainModule.GObj_DataHandler, .EnumMode = ARKWECommon.ADConnectionManager.EnumerationMode}
    End Function

    ''' <summary>
    ''' File and Folder Permissions: the wizard, given two folders, closes with them and the
    ''' item's key; the engine's collection for that key reads the folder options the wizard saved
    ''' (Include sub-folders True, level 0, hide identical True) into each folder's status key. Mono
    ''' reads no NTFS ACLs, so the walk itself records nothing more.
    ''' </summary>
    <Fact>
    Public Sub TheFolderPermissionsItemCollectsTheWizardsFoldersWithTheirOptions()
        Dim folders() As String = {"\\localhost\data\a", "\\localhost\data\b"}
        Using data As New DataFolder()
            ARKWECommon.mGlob.GB_FullVersion = True
            Try
                Dim info As New ARKWE.BuiltinReportSelectionInfo With {.ReportName = "File and Folder Permissions", .ReportKey = ItemKey("File and Folder Permissions"), .ReportCategory = "PermissionsListBox", .IspermissionReport = True, .IsDialogCancelled = True}
                Using wizard As New PermissionWizardForm With {.BRSelectionInfoObject = info, .IsInputFromActionPane = True}
                    DataFolder.WhenOpen(Of PermissionWizardForm)(Sub(f)
                                                                     For Each folder As String In folders
                                                                         f.txtFolderPath.Text = folder
                                                                         f.cmdAddFolder.PerformClick()
                                                                     Next
                                                                     f.cmdCancel.PerformClick()
                                                                 End Sub)
                    wizard.ShowDialog()
                End Using
                Assert.False(info.IsDialogCancelled, data.Log)
                Assert.Equal("Report211", info.ReportKey)
                Assert.Equal(folders, DirectCast(info.SharedFolderList, Object()).Take(2).Cast(Of String)())

                Engine(info.ReportKey).Collect(info.ReportKey, 1, False, Nothing, Nothing, Nothing, info.SharedFolderList, "", Nothing, False)

                For Each folder As String In folders
                    Assert.Equal("D", TestScalar(MainModule.GObj_DataHandler.DbName("Reports"), "Select ReportStatus from tblStatus Where [Folder Path] = '" & folder & "|True|0|True' And ReportName = 'Report211'"))
                Next
            Finally
                ARKWECommon.mGlob.GB_FullVersion = False
            End Try
        End Using
    End Sub

    Private Shared Function TestScalar(ByVal database As String, ByVal sql As String) As Object
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & database)
        Try
            Dim rs As Object = cn.Execute(sql)
            TestScalar = If(rs.EOF, Nothing, rs.Fields(0).Value)
            rs.Close()
        Finally
            cn.Close()
        End Try
    End Function
End Class
