' Partial form class whose designer code lays out a fixed dialog: an enterprise tree view, OK and
' Cancel buttons, an Add Domains tool strip button, hidden scan-profile controls, and an image
' list keyed by name. The other method takes a tree of reports and, for each top-level node, sets
' the report's host input option, then replaces that report's tblSchedules row in the
' TempScheduleInfo database. The connection is opened once; the recordset is reopened and closed
' per node.
Imports VB = Microsoft.VisualBasic
Imports Microsoft.Win32
Imports SELLETOCommon.mGlob
Imports SELLETOCommon.mVariables
Namespace NorbeVo
Partial Friend Class frmEnterpriseWithShare
	Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.yvjqFZ = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEnterpriseWithShare))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(yvjqFZ)
		Me.cmdEditProfile = New System.Windows.Forms.Button
		Me.cmdNewProfile = New System.Windows.Forms.Button
		Me.optScanOption1 = New System.Windows.Forms.RadioButton
		Me.cboScanProfiles = New System.Windows.Forms.ComboBox
		Me.tvwEnterprise = New System.Windows.Forms.TreeView
		Me.optScanOption0 = New System.Windows.Forms.RadioButton
		Me.Frame2 = New System.Windows.Forms.GroupBox
		Me.cmdApplyTo = New System.Windows.Forms.Button
		Me.cmdCancel = New System.Windows.Forms.Button
		Me.cmdOK = New System.Windows.Forms.Button
		Me.FraSeparator = New System.Windows.Forms.GroupBox
		Me.tvwSelected = New System.Windows.Forms.TreeView
		Me.tvwApplyToReports = New System.Windows.Forms.TreeView
		Me.lblDescription = New System.Windows.Forms.Label
		Me.addstrip = New System.Windows.Forms.ToolStrip
		Me.xk = New System.Windows.Forms.ToolStripButton
		Me.img16by16 = New System.Windows.Forms.ImageList(yvjqFZ)
		Me.addstrip.SuspendLayout()
		Me.SuspendLayout()
		'
		'cmdEditProfile
		'
		Me.cmdEditProfile.BackColor = System.Drawing.SystemColors.Control
		Me.cmdEditProfile.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdEditProfile.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdEditProfile.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdEditProfile.Image = (CType(resources.GetObject("cmdEditProfile.Image"), System.Drawing.Image))
		Me.cmdEditProfile.Location = New System.Drawing.Point(141, 368)
		Me.cmdEditProfile.Name = "cmdEditProfile"
		Me.cmdEditProfile.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdEditProfile.Size = New System.Drawing.Size(10, 10)
		Me.cmdEditProfile.TabIndex = 5
		Me.cmdEditProfile.TextAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.ToolTip1.SetToolTip(Me.cmdEditProfile, "Edit Profile")
		Me.cmdEditProfile.UseVisualStyleBackColor = False
		Me.cmdEditProfile.Visible = False
		'
		'cmdNewProfile
		'
		Me.cmdNewProfile.BackColor = System.Drawing.SystemColors.Control
		Me.cmdNewProfile.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdNewProfile.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdNewProfile.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdNewProfile.Image = (CType(resources.GetObject("cmdNewProfile.Image"), System.Drawing.Image))
		Me.cmdNewProfile.Location = New System.Drawing.Point(111, 368)
		Me.cmdNewProfile.Name = "cmdNewProfile"
		Me.cmdNewProfile.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdNewProfile.Size = New System.Drawing.Size(10, 10)
		Me.cmdNewProfile.TabIndex = 4
		Me.cmdNewProfile.TextAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.ToolTip1.SetToolTip(Me.cmdNewProfile, "New Profile")
		Me.cmdNewProfile.UseVisualStyleBackColor = False
		Me.cmdNewProfile.Visible = False
		'
		'optScanOption1
		'
		Me.optScanOption1.BackColor = System.Drawing.SystemColors.Control
		Me.optScanOption1.Cursor = System.Windows.Forms.Cursors.Default
		Me.optScanOption1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.optScanOption1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.optScanOption1.Location = New System.Drawing.Point(4, 360)
		Me.optScanOption1.Name = "optScanOption1"
		Me.optScanOption1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.optScanOption1.Size = New System.Drawing.Size(18, 10)
		Me.optScanOption1.TabIndex = 2
		Me.optScanOption1.Text = "Select Scan &Profile:"
		Me.optScanOption1.UseVisualStyleBackColor = False
		Me.optScanOption1.Visible = False
		'
		'cboScanProfiles
		'
		Me.cboScanProfiles.BackColor = System.Drawing.SystemColors.Window
		Me.cboScanProfiles.Cursor = System.Windows.Forms.Cursors.Default
		Me.cboScanProfiles.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cboScanProfiles.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cboScanProfiles.ForeColor = System.Drawing.SystemColors.WindowText
		Me.cboScanProfiles.Location = New System.Drawing.Point(122, 356)
		Me.cboScanProfiles.Name = "cboScanProfiles"
		Me.cboScanProfiles.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cboScanProfiles.Size = New System.Drawing.Size(10, 21)
		Me.cboScanProfiles.TabIndex = 3
		Me.cboScanProfiles.Visible = False
		'
		'tvwEnterprise
		'
		Me.tvwEnterprise.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.tvwEnterprise.Indent = 20
		Me.tvwEnterprise.ItemHeight = 20
		Me.tvwEnterprise.Location = New System.Drawing.Point(2, 69)
		Me.tvwEnterprise.Name = "tvwEnterprise"
		Me.tvwEnterprise.Size = New System.Drawing.Size(440, 280)
		Me.tvwEnterprise.TabIndex = 1
		'
		'optScanOption0
		'
		Me.optScanOption0.BackColor = System.Drawing.SystemColors.Control
		Me.optScanOption0.Checked = True
		Me.optScanOption0.Cursor = System.Windows.Forms.Cursors.Default
		Me.optScanOption0.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.optScanOption0.ForeColor = System.Drawing.SystemColors.ControlText
		Me.optScanOption0.Location = New System.Drawing.Point(24, 366)
		Me.optScanOption0.Name = "optScanOption0"
		Me.optScanOption0.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.optScanOption0.Size = New System.Drawing.Size(111, 10)
		Me.optScanOption0.TabIndex = 0
		Me.optScanOption0.TabStop = True
		Me.optScanOption0.Text = "&Select Domain/Server"
		Me.optScanOption0.UseVisualStyleBackColor = False
		Me.optScanOption0.Visible = False
		'
		'Frame2
		'
		Me.Frame2.BackColor = System.Drawing.SystemColors.Control
		Me.Frame2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Frame2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Frame2.Location = New System.Drawing.Point(0, 42)
		Me.Frame2.Name = "Frame2"
		Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame2.Size = New System.Drawing.Size(443, 2)
		Me.Frame2.TabIndex = 13
		Me.Frame2.TabStop = False
		'
		'cmdApplyTo
		'
		Me.cmdApplyTo.BackColor = System.Drawing.SystemColors.Control
		Me.cmdApplyTo.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdApplyTo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdApplyTo.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdApplyTo.Location = New System.Drawing.Point(4, 368)
		Me.cmdApplyTo.Name = "cmdApplyTo"
		Me.cmdApplyTo.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdApplyTo.Size = New System.Drawing.Size(10, 10)
		Me.cmdApplyTo.TabIndex = 6
		Me.cmdApplyTo.Text = "&Apply to Reports..."
		Me.cmdApplyTo.UseVisualStyleBackColor = True
		Me.cmdApplyTo.Visible = False
		'
		'cmdCancel
		'
		Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
		Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.cmdCancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdCancel.Location = New System.Drawing.Point(369, 354)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdCancel.Size = New System.Drawing.Size(71, 23)
		Me.cmdCancel.TabIndex = 8
		Me.cmdCancel.Text = "&Cancel"
		Me.cmdCancel.UseVisualStyleBackColor = True
		'
		'cmdOK
		'
		Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
		Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdOK.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdOK.Location = New System.Drawing.Point(294, 354)
		Me.cmdOK.Name = "cmdOK"
		Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdOK.Size = New System.Drawing.Size(71, 23)
		Me.cmdOK.TabIndex = 7
		Me.cmdOK.Text = "&OK"
		Me.cmdOK.UseVisualStyleBackColor = True
		'
		'FraSeparator
		'
		Me.FraSeparator.BackColor = System.Drawing.SystemColors.Control
		Me.FraSeparator.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FraSeparator.ForeColor = System.Drawing.SystemColors.ControlText
		Me.FraSeparator.Location = New System.Drawing.Point(1, 347)
		Me.FraSeparator.Name = "FraSeparator"
		Me.FraSeparator.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.FraSeparator.Size = New System.Drawing.Size(450, 2)
		Me.FraSeparator.TabIndex = 9
		Me.FraSeparator.TabStop = False
		'
		'tvwSelected
		'
		Me.tvwSelected.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.tvwSelected.Indent = 20
		Me.tvwSelected.ItemHeight = 20
		Me.tvwSelected.Location = New System.Drawing.Point(6, 122)
		Me.tvwSelected.Name = "tvwSelected"
		Me.tvwSelected.Size = New System.Drawing.Size(333, 171)
		Me.tvwSelected.TabIndex = 10
		Me.tvwSelected.Visible = False
		'
		'tvwApplyToReports
		'
		Me.tvwApplyToReports.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.tvwApplyToReports.Indent = 24
		Me.tvwApplyToReports.Location = New System.Drawing.Point(6, 122)
		Me.tvwApplyToReports.Name = "tvwApplyToReports"
		Me.tvwApplyToReports.Size = New System.Drawing.Size(329, 177)
		Me.tvwApplyToReports.TabIndex = 11
		Me.tvwApplyToReports.Visible = False
		'
		'lblDescription
		'
		Me.lblDescription.BackColor = System.Drawing.SystemColors.Window
		Me.lblDescription.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblDescription.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblDescription.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblDescription.Location = New System.Drawing.Point(1, 0)
		Me.lblDescription.Name = "lblDescription"
		Me.lblDescription.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblDescription.Size = New System.Drawing.Size(443, 39)
		Me.lblDescription.TabIndex = 12
		Me.lblDescription.Text = resources.GetString("lblDescription.Text")
		'
		'addstrip
		'
		Me.addstrip.AutoSize = False
		Me.addstrip.CanOverflow = False
		Me.addstrip.Dock = System.Windows.Forms.DockStyle.None
		Me.addstrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.xk})
		Me.addstrip.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
		Me.addstrip.Location = New System.Drawing.Point(340, 45)
		Me.addstrip.Margin = New System.Windows.Forms.Padding(1)
		Me.addstrip.Name = "addstrip"
		Me.addstrip.Size = New System.Drawing.Size(96, 19)
		Me.addstrip.TabIndex = 15
		Me.addstrip.Text = "ToolStrip1"
		'
		'ToolStripButton1
		'
		Me.xk.Image = CType(resources.GetObject("ToolStripButton1.Image"), System.Drawing.Image)
		Me.xk.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.xk.Margin = New System.Windows.Forms.Padding(1)
		Me.xk.MergeIndex = 1
		Me.xk.Name = "ToolStripButton1"
		Me.xk.Size = New System.Drawing.Size(99, 20)
		Me.xk.Text = "&Add Domains"
		'
		'img16by16
		'
		Me.img16by16.ImageStream = (CType(resources.GetObject("img16by16.ImageStream"), System.Windows.Forms.ImageListStreamer))
		Me.img16by16.TransparentColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
		Me.img16by16.Images.SetKeyName(0, "computers")
		Me.img16by16.Images.SetKeyName(1, "report")
		Me.img16by16.Images.SetKeyName(2, "new")
		Me.img16by16.Images.SetKeyName(3, "refresh1")
		Me.img16by16.Images.SetKeyName(4, "export_old")
		Me.img16by16.Images.SetKeyName(5, "ipsecurity")
		Me.img16by16.Images.SetKeyName(6, "password")
		Me.img16by16.Images.SetKeyName(7, "lockout")
		Me.img16by16.Images.SetKeyName(8, "saasanam")
		Me.img16by16.Images.SetKeyName(9, "key")
		Me.img16by16.Images.SetKeyName(10, "printer")
		Me.img16by16.Images.SetKeyName(11, "print")
		Me.img16by16.Images.SetKeyName(12, "props")
		Me.img16by16.Images.SetKeyName(13, "net1")
		Me.img16by16.Images.SetKeyName(14, "preview_old")
		Me.img16by16.Images.SetKeyName(15, "event")
		Me.img16by16.Images.SetKeyName(16, "net")
		Me.img16by16.Images.SetKeyName(17, "computer")
		Me.img16by16.Images.SetKeyName(18, "user")
		Me.img16by16.Images.SetKeyName(19, "share")
		Me.img16by16.Images.SetKeyName(20, "share1")
		Me.img16by16.Images.SetKeyName(21, "users12")
		Me.img16by16.Images.SetKeyName(22, "close_all")
		Me.img16by16.Images.SetKeyName(23, "minimize_all")
		Me.img16by16.Images.SetKeyName(24, "service")
		Me.img16by16.Images.SetKeyName(25, "restore_all")
		Me.img16by16.Images.SetKeyName(26, "print_setup")
		Me.img16by16.Images.SetKeyName(27, "props1")
		Me.img16by16.Images.SetKeyName(28, "torch")
		Me.img16by16.Images.SetKeyName(29, "computererror")
		Me.img16by16.Images.SetKeyName(30, "stand")
		Me.img16by16.Images.SetKeyName(31, "domainerror")
		Me.img16by16.Images.SetKeyName(32, "custom")
		Me.img16by16.Images.SetKeyName(33, "filter_old")
		Me.img16by16.Images.SetKeyName(34, "filterold1")
		Me.img16by16.Images.SetKeyName(35, "customize")
		Me.img16by16.Images.SetKeyName(36, "exportplus")
		Me.img16by16.Images.SetKeyName(37, "printplus")
		Me.img16by16.Images.SetKeyName(38, "favorites")
		Me.img16by16.Images.SetKeyName(39, "warn")
		Me.img16by16.Images.SetKeyName(40, "clock")
		Me.img16by16.Images.SetKeyName(41, "unchecked1")
		Me.img16by16.Images.SetKeyName(42, "checked1")
		Me.img16by16.Images.SetKeyName(43, "greencomputersel")
		Me.img16by16.Images.SetKeyName(44, "greencomputer")
		Me.img16by16.Images.SetKeyName(45, "dots")
		Me.img16by16.Images.SetKeyName(46, "dotsexp")
		Me.img16by16.Images.SetKeyName(47, "branch_old")
		Me.img16by16.Images.SetKeyName(48, "value")
		Me.img16by16.Images.SetKeyName(49, "error")
		Me.img16by16.Images.SetKeyName(50, "cancelled")
		Me.img16by16.Images.SetKeyName(51, "export1")
		Me.img16by16.Images.SetKeyName(52, "preview1")
		Me.img16by16.Images.SetKeyName(53, "branch")
		Me.img16by16.Images.SetKeyName(54, "systeminfo")
		Me.img16by16.Images.SetKeyName(55, "preview3")
		Me.img16by16.Images.SetKeyName(56, "filter2")
		Me.img16by16.Images.SetKeyName(57, "email")
		Me.img16by16.Images.SetKeyName(58, "find")
		Me.img16by16.Images.SetKeyName(59, "filter1")
		Me.img16by16.Images.SetKeyName(60, "refresh")
		Me.img16by16.Images.SetKeyName(61, "filter")
		Me.img16by16.Images.SetKeyName(62, "export")
		Me.img16by16.Images.SetKeyName(63, "preview")
		Me.img16by16.Images.SetKeyName(64, "Forest")
		Me.img16by16.Images.SetKeyName(65, "checkednew")
		Me.img16by16.Images.SetKeyName(66, "uncheckednew")
		Me.img16by16.Images.SetKeyName(67, "line")
		Me.img16by16.Images.SetKeyName(68, "users")
		'
		'frmEnterpriseWithShare
		'
		Me.AcceptButton = Me.cmdOK
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.CancelButton = Me.cmdCancel
		Me.ClientSize = New System.Drawing.Size(444, 380)
		Me.Controls.Add(Me.cmdEditProfile)
		Me.Controls.Add(Me.optScanOption1)
		Me.Controls.Add(Me.cboScanProfiles)
		Me.Controls.Add(Me.cmdNewProfile)
		Me.Controls.Add(Me.tvwEnterprise)
		Me.Controls.Add(Me.optScanOption0)
		Me.Controls.Add(Me.Frame2)
		Me.Controls.Add(Me.cmdApplyTo)
		Me.Controls.Add(Me.cmdCancel)
		Me.Controls.Add(Me.cmdOK)
		Me.Controls.Add(Me.FraSeparator)
		Me.Controls.Add(Me.tvwSelected)
		Me.Controls.Add(Me.tvwApplyToReports)
		Me.Controls.Add(Me.lblDescription)
		Me.Controls.Add(Me.addstrip)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Location = New System.Drawing.Point(3, 22)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmEnterpriseWithShares"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Tag = "enterprise"
		Me.Text = "Select Shares "
		Me.addstrip.ResumeLayout(False)
		Me.addstrip.PerformLayout()
		Me.ResumeLayout(False)

	End Sub
    ''' <summary>
    ''' Owns ToolTip1 and img16by16, which are created with it.
    ''' </summary>
    Private yvjqFZ As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents addstrip As System.Windows.Forms.ToolStrip
    ''' <summary>
    ''' Its designer name and resource key are "ToolStripButton1", so its image is looked up under
    ''' that key.
    ''' </summary>
    Friend WithEvents xk As System.Windows.Forms.ToolStripButton
    Public WithEvents img16by16 As System.Windows.Forms.ImageList
    Public WithEvents cmdEditProfile As System.Windows.Forms.Button
    Public WithEvents optScanOption1 As System.Windows.Forms.RadioButton
    Public WithEvents cboScanProfiles As System.Windows.Forms.ComboBox
    Public WithEvents cmdNewProfile As System.Windows.Forms.Button
    Public WithEvents tvwEnterprise As System.Windows.Forms.TreeView
    Public WithEvents optScanOption0 As System.Windows.Forms.RadioButton
    Public WithEvents Frame2 As System.Windows.Forms.GroupBox
    Public WithEvents cmdApplyTo As System.Windows.Forms.Button
    Public WithEvents cmdCancel As System.Windows.Forms.Button
    Public WithEvents cmdOK As System.Windows.Forms.Button
    Public WithEvents FraSeparator As System.Windows.Forms.GroupBox
    Public WithEvents tvwSelected As System.Windows.Forms.TreeView
    Public WithEvents tvwApplyToReports As System.Windows.Forms.TreeView
    Public WithEvents lblDescription As System.Windows.Forms.Label
#End Region 
	
	''' <summary>
	''' Must be set before ApplyScanProfileToSelectedReports runs, because its DbName supplies the
	''' schedule database.
	''' </summary>
	Dim objDbHandler As WelraTor.DataHandler
	
    Private Sub ApplyScanProfileToSelectedReports(ByRef oTreeview As Object, ByRef HostInputOption As SELLETOCommon.mVariables.ReportHostInputOptionEnum, ByRef SchTabValue As String, ByRef ScanProfileType As SELLETOCommon.mVariables.ScanProfileTypeEnum)
        ' Purpose: If isn't a New Profile Creation. then update the Selected Reports Host Input Option
        On Error GoTo MERR
        Dim i As Short
        Dim oCon, oRS As Object
        Dim strSiriFileName As String
        Dim ReportNamesRootLevel As String

        oCon = CreateObject("ADODB.Connection")
        oRS = CreateObject("ADODB.Recordset")

        ' If the connection fails, no report is updated and the method only closes both objects.
        If Not OpenConnection(oCon, objDbHandler.DbName("TempScheduleInfo")) Then GoTo EndProc


        'Split the report file name
        For i = 0 To oTreeview.Nodes.Count - 1

            ' Only top-level nodes are visited, and each node's Name is used as the report key.
            strSiriFileName = oTreeview.Nodes(i).Name

            'Set the HostInputOption for the Delected reports
            SetReportHostInputOption(strSiriFileName, Nothing, True, HostInputOption, SchTabValue, ScanProfileType)

            ' The 1=2 filter opens an empty recordset only to get the table's columns for AddNew,
            ' so no existing rows are read. It is opened before the old row is deleted, so a report
            ' whose recordset does not open keeps its row.
            If OpenRecordSet(oRS, "SELECT * FROM tblSchedules WHERE 1=2", oCon) Then
                'Delete the selected reports information from tblSchedules
                oCon.Execute("Delete from tblSchedules where [STab] = " & Quotes(strSiriFileName), , adExecuteNoRecords)
                oRS.AddNew()
                oRS("Src Name") = SchTabValue
                ' Takes the text before the first dash, so "Users-Locked" gives "Users"; a name
                ' without a dash is used whole.
                If strSiriFileName.Contains("-") Then
                    ReportNamesRootLevel = Mid(strSiriFileName, 1, InStr(strSiriFileName, "-") - 1)
                Else
                    ReportNamesRootLevel = strSiriFileName
                End If
                oRS("RLevel") = ReportNamesRootLevel
                oRS("STab") = strSiriFileName
                oRS("Host Input Option") = HostInputOption
                oRS.Update()
                ' Closed each pass so the next node's OpenRecordSet can reuse oRS.
                oRS.Close()
            End If

        Next i

EndProc:
        ' Reached both on normal completion and after an error.
        CloseConnection(oRS)
        CloseConnection(oCon)

        Exit Sub
MERR:
        WriteToLog(Err.Number, Err.Description, "NTFSSecurityAuditor-DomainScanner-frmEnterpriseWithShare", "ApplyScanProfileToSelectedReports")
        ' Any error stops the loop, so the remaining nodes are not processed.
        Resume EndProc

    End Sub


End Class
End Namespace
