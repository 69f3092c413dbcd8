Public Class DialogTests
    ''' <summary>A report form's grid (as ResourcesForm hands itself to the filter and customise dialogs).</summary>
    Private Shared Function ReportForm() As Form
        Dim table As New DataTable()
        table.Columns.Add("Share Name") : table.Columns.Add("Server")
        table.Rows.Add("Finance", "FS01") : table.Rows.Add("Public", "FS01") : table.Rows.Add("Fin'Archive", "FS02")
        Dim form As New Form()
        form.Controls.Add(New DataGridView With {.DataSource = table})
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    <Fact>
    Public Sub TheFilterShowsTheMatchingRowsAndClearShowsAll()
        Using report As Form = ReportForm()
            Dim view As DataView = FilterForm.ShownRows(report)
            Using filter As New FilterForm With {.objFormFilter = report}
                DataFolder.WhenOpen(Of FilterForm)(Sub(f)
                                                       f.cboColumn.Text = "Share Name"
                                                       f.cboOperator.Text = "Starts with"
                                                       f.txtValue.Text = "Fin'"
                                                       f.cmdApply.PerformClick()
                                                   End Sub)
                Assert.Equal(DialogResult.OK, filter.ShowDialog())
            End Using
            Assert.Equal(1, view.Count)
            Assert.Equal("Fin'Archive", view(0)("Share Name"))
            Assert.True(FilterForm.blnFilterApplied)
            Using filter As New FilterForm With {.objFormFilter = report}
                DataFolder.WhenOpen(Of FilterForm)(Sub(f) f.cmdClear.PerformClick())
                filter.ShowDialog()
            End Using
            Assert.Equal(3, view.Count)
            Assert.False(FilterForm.blnFilterApplied)
        End Using
    End Sub

    <Fact>
    Public Sub CustomisingHidesTheUncheckedColumns()
        Using report As Form = ReportForm()
            Using customize As New CustomizeForm With {.objFormCustomize = report}
                DataFolder.WhenOpen(Of CustomizeForm)(Sub(f)
                                                          f.lstColumns.SetItemChecked(1, False)
                                                          f.cmdOK.PerformClick()
                                                      End Sub)
                customize.ShowDialog()
            End Using
            Dim grid = DirectCast(report.Controls(0), DataGridView)
            Assert.True(grid.Columns("Share Name").Visible)
            Assert.False(grid.Columns("Server").Visible)
        End Using
    End Sub

    ''' <summary>The e-mail page of the settings: the SMTP server and From address saved, the SMTP password kept.</summary>
    <Fact>
    Public Sub SavedMailSettingsKeepTheSmtpPassword()
        Using data As New DataFolder()
            Dim file As String = Path.Combine(data.UserData, "Settings", "EmailSettings.xml")
            IO.File.WriteAllText(file, "<?xml version=""1.0""?><EmailSettings><SMTPServer>old</SMTPServer><FromAddress>old@arkwe.test</FromAddress><SMTPPassword>Mail.Pass1</SMTPPassword></EmailSettings>")
            Using settings As New ConfigurationSettingsForm With {.ToSelectNodeTag = ConfigurationSettingsForm.EMAIL_NODE}
                DataFolder.WhenOpen(Of ConfigurationSettingsForm)(Sub(f)
                                                                      Assert.Equal("old", f.SmtpServerBox.Text)
                                                                      f.SmtpServerBox.Text = "127.0.0.1"
                                                                      f.FromAddressBox.Text = "reports@arkwe.test"
                                                                      f.OkButton.PerformClick()
                                                                  End Sub)
                Assert.Equal(DialogResult.OK, settings.ShowDialog())
            End Using
            Dim saved As String = IO.File.ReadAllText(file)
            Assert.Contains("<SMTPServer>127.0.0.1</SMTPServer>", saved)
            Assert.Contains("<FromAddress>reports@arkwe.test</FromAddress>", saved)
            Assert.Contains("<SMTPPassword>Mail.Pass1</SMTPPassword>", saved)
        End Using
    End Sub

    <Fact>
    Public Sub AnInvalidFromAddressIsNotSaved()
        Using data As New DataFolder()
            Using settings As New ConfigurationSettingsForm With {.ToSelectNodeTag = ConfigurationSettingsForm.EMAIL_NODE}
                DataFolder.WhenOpen(Of ConfigurationSettingsForm)(Sub(f)
                                                                      f.SmtpServerBox.Text = "127.0.0.1"
                                                                      f.FromAddressBox.Text = "reports.arkwe.test"
                                                                      f.OkButton.PerformClick()
                                                                      Assert.True(f.Visible)
                                                                      f.CancelActionButton.PerformClick()
                                                                  End Sub)
                settings.ShowDialog()
            End Using
            Assert.DoesNotContain("reports.arkwe.test", IO.File.ReadAllText(Path.Combine(data.UserData, "Settings", "EmailSettings.xml")))
        End Using
    End Sub

    ''' <summary>About after the start's licence check: the licence engine refuses, so no licence is shown.</summary>
    <Fact>
    Public Sub AboutShowsTheRefusedLicence()
        Using data As New DataFolder()
            Assert.False(ARKWECommon.mGlob.CheckEval(False))
            Using about As New AboutForm()
                about.Show()
                Assert.StartsWith("Unable to retrieve license information", about.txtLicenseInfo.Text)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The Power Export wizard's advanced schedule keeps a schedule without repetition, whatever the
    ''' greyed interval and duration hold (any message box that comes up is closed and counted).
    ''' </summary>
    <Fact>
    Public Sub AScheduleWithoutRepetitionIsKept()
        Dim info As New ScheduleSettings With {.m_strStartDate = "01/02/2025", .m_blnRepeat = True, .m_varRepeatCnt = 120, .m_varRepeatDur = 60}
        Dim messages As Integer = 0
        Using form As New AdvancedScheduleForm With {.TaskInfo = info}, closer As New Timer With {.Interval = 200}
            AddHandler closer.Tick, Sub()
                                        For Each open As Form In Application.OpenForms
                                            If open IsNot form Then messages += 1 : open.Close() : Exit For
                                        Next
                                    End Sub
            form.Show()
            form.ChkRepeatTask.Checked = False
            closer.Start()
            form.cmdOk.PerformClick()
            closer.Stop()
        End Using
        Assert.Equal(0, messages)
        Assert.False(info.m_blnRepeat)
    End Sub

    ''' <summary>The Find dialog with its current-progress label shown keeps both labels inside the dialog.</summary>
    <Fact>
    Public Sub TheFindDialogShowsItsProgressLabels()
        Using dialog As New ARKWE.frmFindProgressDialog()
            dialog.gProcessingInfo = New ARKWE.FindProcessingDialog With {.CallBackProcedureName = "", .CurrentProgressLabelVisible = True}
            dialog.Show()
            dialog.Width += 10
            Assert.InRange(dialog.lblOverallProcessDescription.Top, 0, dialog.ClientSize.Height - 1)
            Assert.InRange(dialog.lblCurrentProcessDescription.Top, 0, dialog.ClientSize.Height - 1)
        End Using
    End Sub

    ''' <summary>Showing a report (here one with nothing to collect) leaves the host it was shown for selected.</summary>
    <Fact>
    Public Sub ShowingAReportKeepsTheSelectedHost()
        Using data As New DataFolder(), report As New Form(), closer As New Timer With {.Interval = 200}
            AddHandler closer.Tick, Sub()
                                        For Each open As Form In Application.OpenForms
                                            If open IsNot report Then open.Close() : Exit For
                                        Next
                                    End Sub
            Dim handler As WelraTor.DataHandler = MainModule.GObj_DataHandler
            handler.ParentForm = report : handler.GStr_Resource = "Nones" : handler.GStr_Tab = "Nones-None" : handler.GStr_Host = "FS01"
            Try
                closer.Start()
                DomainTreeBuilder.ShowReport(False, False, "", "")
            Finally
                closer.Stop()
                handler.ParentForm = Nothing
            End Try
            Assert.Equal("FS01", handler.GStr_Host)
        End Using
    End Sub
End Class
