' Declares the layout of a fixed-size, taskbar-less dialog that opens centred on its parent and
' offers two radio choices: pick domains or servers in a check-box tree, or pick a scan profile
' from a list. InitializeComponent creates every control, places it, and adds it to the form. It
' runs inside SuspendLayout/ResumeLayout so layout is computed once at the end. The class also
' keeps help strings, flag and option fields, and the public report-info field for the form's
' other code to read and set.
#Region "Module Code"

Namespace ReportSelection
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class EnterpriseForm
    Inherits System.Windows.Forms.Form
#Region "Declarations"

    Const FormHelpId As String = "ARKWE-Main-frmEnterprise"
    ''' <summary>
    ''' Stored as constants, so the help wording is fixed when the program is built and never read
    ''' from the resource file.
    ''' </summary>
    Const ApplyToHelpText As String = "Select one or more domains. Click on the Apply To button in order to apply the same list of domains for all the selected Reports."
    Const ScanHelpText As String = "To generate the report for all servers in a domain, select the domain, or select a set of servers to restrict the domain scan. Or you may select a Scan Profile."
    Const ServerHelpText As String = "Select a server to view available users and groups."

    Private _focusOnTabChange As Boolean
    Private _ignoreNodeSelection As Boolean
    Private _profileMode As Short
    Private _applyToAll As Boolean
    Dim _childNodeSelected As Boolean

    ''' <summary>
    ''' A public field rather than a property, so any caller can assign or replace it with no check.
    ''' </summary>
    Public gobjReportInfo As ARKWECommon.SearchInfo

    Private _allowDomainSelection As Boolean
    Private _isSaved As Boolean
    Private _hostInputOption As AppConstants.HostInputOption2
    Private _hostInputName As String
    Private _hostInputDetail As AppConstants.ScanProfileType2

    Dim _builtinReportName As String

#End Region

    ''' <summary>
    ''' InitializeComponent must run first, because every control field stays Nothing until it does.
    ''' </summary>
    Public Sub New()

        InitializeComponent()

    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes the base form release its window handle and controls even if disposing
        ' the component container throws.
        Try
            ' When disposing is False the call comes from finalization, where other managed
            ' objects must not be touched. Both tool tips are created on this container, so they
            ' are released here.
            If disposing AndAlso _components IsNot Nothing Then
                _components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private _components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me._components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EnterpriseForm))
        Me.InfoButton = New System.Windows.Forms.Button()
        Me.optScanOption1 = New System.Windows.Forms.RadioButton()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me._components)
        Me.cmdEditProfile = New System.Windows.Forms.Button()
        Me.cmdNewProfile = New System.Windows.Forms.Button()
        Me.cboScanProfiles = New System.Windows.Forms.ComboBox()
        Me.tvwEnterprise = New System.Windows.Forms.TreeView()
        Me.optScanOption0 = New System.Windows.Forms.RadioButton()
        Me.Frame2 = New System.Windows.Forms.GroupBox()
        Me.AddDomainsButton = New System.Windows.Forms.ToolStripButton()
        Me.cmdApplyTo = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.FraSeparator = New System.Windows.Forms.GroupBox()
        Me.InfoToolTip = New System.Windows.Forms.ToolTip(Me._components)
        Me.tvwSelected = New System.Windows.Forms.TreeView()
        Me.tvwApplyToReports = New System.Windows.Forms.TreeView()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.addstrip = New System.Windows.Forms.ToolStrip()
        Me.addstrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdInfo
        '
        Me.InfoButton.BackColor = System.Drawing.Color.Transparent
        Me.InfoButton.Image = CType(resources.GetObject("cmdInfo.Image"), System.Drawing.Image)
        Me.InfoButton.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.InfoButton.Location = New System.Drawing.Point(321, 316)
        Me.InfoButton.Name = "cmdInfo"
        Me.InfoButton.Size = New System.Drawing.Size(27, 23)
        Me.InfoButton.TabIndex = 123
        Me.InfoButton.UseVisualStyleBackColor = False
        '
        'optScanOption1
        '
        Me.optScanOption1.AutoSize = True
        Me.optScanOption1.BackColor = System.Drawing.SystemColors.Control
        Me.optScanOption1.Cursor = System.Windows.Forms.Cursors.Default
        Me.optScanOption1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optScanOption1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optScanOption1.Location = New System.Drawing.Point(6, 319)
        Me.optScanOption1.Name = "optScanOption1"
        Me.optScanOption1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optScanOption1.Size = New System.Drawing.Size(117, 17)
        Me.optScanOption1.TabIndex = 2
        Me.optScanOption1.TabStop = True
        Me.optScanOption1.Text = "Select Scan &Profile:"
        Me.optScanOption1.UseVisualStyleBackColor = False
        '
        'cmdEditProfile
        '
        Me.cmdEditProfile.BackColor = System.Drawing.SystemColors.Control
        Me.cmdEditProfile.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdEditProfile.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdEditProfile.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdEditProfile.Image = CType(resources.GetObject("cmdEditProfile.Image"), System.Drawing.Image)
        Me.cmdEditProfile.Location = New System.Drawing.Point(154, 354)
        Me.cmdEditProfile.Name = "cmdEditProfile"
        Me.cmdEditProfile.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdEditProfile.Size = New System.Drawing.Size(27, 23)
        Me.cmdEditProfile.TabIndex = 113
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
        Me.cmdNewProfile.Image = CType(resources.GetObject("cmdNewProfile.Image"), System.Drawing.Image)
        Me.cmdNewProfile.Location = New System.Drawing.Point(124, 354)
        Me.cmdNewProfile.Name = "cmdNewProfile"
        Me.cmdNewProfile.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdNewProfile.Size = New System.Drawing.Size(27, 23)
        Me.cmdNewProfile.TabIndex = 112
        Me.cmdNewProfile.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ToolTip1.SetToolTip(Me.cmdNewProfile, "New Profile")
        Me.cmdNewProfile.UseVisualStyleBackColor = False
        Me.cmdNewProfile.Visible = False
        '
        'cboScanProfiles
        '
        Me.cboScanProfiles.BackColor = System.Drawing.SystemColors.Window
        Me.cboScanProfiles.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboScanProfiles.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboScanProfiles.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboScanProfiles.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboScanProfiles.Location = New System.Drawing.Point(124, 317)
        Me.cboScanProfiles.Name = "cboScanProfiles"
        Me.cboScanProfiles.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboScanProfiles.Size = New System.Drawing.Size(193, 21)
        Me.cboScanProfiles.TabIndex = 111
        '
        'tvwEnterprise
        '
        Me.tvwEnterprise.CheckBoxes = True
        Me.tvwEnterprise.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvwEnterprise.Indent = 20
        Me.tvwEnterprise.ItemHeight = 20
        Me.tvwEnterprise.Location = New System.Drawing.Point(26, 107)
        Me.tvwEnterprise.Name = "tvwEnterprise"
        Me.tvwEnterprise.Size = New System.Drawing.Size(323, 200)
        Me.tvwEnterprise.TabIndex = 109
        '
        'optScanOption0
        '
        Me.optScanOption0.AutoSize = True
        Me.optScanOption0.BackColor = System.Drawing.SystemColors.Control
        Me.optScanOption0.Cursor = System.Windows.Forms.Cursors.Default
        Me.optScanOption0.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optScanOption0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optScanOption0.Location = New System.Drawing.Point(6, 72)
        Me.optScanOption0.Name = "optScanOption0"
        Me.optScanOption0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optScanOption0.Size = New System.Drawing.Size(128, 17)
        Me.optScanOption0.TabIndex = 0
        Me.optScanOption0.TabStop = True
        Me.optScanOption0.Text = "&Select Domain/Server"
        Me.optScanOption0.UseVisualStyleBackColor = False
        '
        'Frame2
        '
        Me.Frame2.BackColor = System.Drawing.SystemColors.Control
        Me.Frame2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame2.Location = New System.Drawing.Point(2, 67)
        Me.Frame2.Name = "Frame2"
        Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame2.Size = New System.Drawing.Size(427, 2)
        Me.Frame2.TabIndex = 121
        Me.Frame2.TabStop = False
        '
        'ToolStripButton1
        '
        Me.AddDomainsButton.Image = CType(resources.GetObject("ToolStripButton1.Image"), System.Drawing.Image)
        Me.AddDomainsButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AddDomainsButton.Name = "ToolStripButton1"
        Me.AddDomainsButton.Size = New System.Drawing.Size(99, 20)
        Me.AddDomainsButton.Text = "Add Domains"
        '
        'cmdApplyTo
        '
        Me.cmdApplyTo.BackColor = System.Drawing.SystemColors.Control
        Me.cmdApplyTo.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdApplyTo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdApplyTo.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdApplyTo.Location = New System.Drawing.Point(6, 354)
        Me.cmdApplyTo.Name = "cmdApplyTo"
        Me.cmdApplyTo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdApplyTo.Size = New System.Drawing.Size(109, 23)
        Me.cmdApplyTo.TabIndex = 114
        Me.cmdApplyTo.Text = "&Apply to Reports..."
        Me.cmdApplyTo.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(279, 354)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(71, 23)
        Me.cmdCancel.TabIndex = 116
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(204, 354)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(71, 23)
        Me.cmdOK.TabIndex = 115
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'FraSeparator
        '
        Me.FraSeparator.BackColor = System.Drawing.SystemColors.Control
        Me.FraSeparator.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FraSeparator.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FraSeparator.Location = New System.Drawing.Point(0, 346)
        Me.FraSeparator.Name = "FraSeparator"
        Me.FraSeparator.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FraSeparator.Size = New System.Drawing.Size(425, 2)
        Me.FraSeparator.TabIndex = 117
        Me.FraSeparator.TabStop = False
        '
        'tvwSelected
        '
        Me.tvwSelected.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvwSelected.Indent = 20
        Me.tvwSelected.ItemHeight = 20
        Me.tvwSelected.Location = New System.Drawing.Point(2, 121)
        Me.tvwSelected.Name = "tvwSelected"
        Me.tvwSelected.Size = New System.Drawing.Size(333, 171)
        Me.tvwSelected.TabIndex = 118
        Me.tvwSelected.Visible = False
        '
        'tvwApplyToReports
        '
        Me.tvwApplyToReports.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvwApplyToReports.Indent = 24
        Me.tvwApplyToReports.Location = New System.Drawing.Point(2, 121)
        Me.tvwApplyToReports.Name = "tvwApplyToReports"
        Me.tvwApplyToReports.Size = New System.Drawing.Size(329, 177)
        Me.tvwApplyToReports.TabIndex = 119
        Me.tvwApplyToReports.Visible = False
        '
        'lblDescription
        '
        Me.lblDescription.BackColor = System.Drawing.SystemColors.Window
        Me.lblDescription.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDescription.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDescription.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDescription.Location = New System.Drawing.Point(3, 1)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDescription.Size = New System.Drawing.Size(349, 66)
        Me.lblDescription.TabIndex = 120
        Me.lblDescription.Text = resources.GetString("lblDescription.Text")
        '
        'addstrip
        '
        Me.addstrip.AutoSize = False
        Me.addstrip.CanOverflow = False
        Me.addstrip.Dock = System.Windows.Forms.DockStyle.None
        Me.addstrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AddDomainsButton})
        Me.addstrip.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.addstrip.Location = New System.Drawing.Point(250, 83)
        Me.addstrip.Name = "addstrip"
        Me.addstrip.Size = New System.Drawing.Size(98, 22)
        Me.addstrip.TabIndex = 122
        Me.addstrip.Text = "ToolStrip1"
        '
        'frmEnterprise
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(354, 381)
        Me.Controls.Add(Me.InfoButton)
        Me.Controls.Add(Me.optScanOption1)
        Me.Controls.Add(Me.cmdEditProfile)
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
        Me.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEnterprise"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select Domain(s)/Server(s)"
        Me.addstrip.ResumeLayout(False)
        Me.addstrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    ''' <summary>
    ''' Its image is read from the resource key "cmdInfo.Image", which follows the control Name
    ''' rather than this field name; AddDomainsButton likewise uses "ToolStripButton1".
    ''' </summary>
    Friend WithEvents InfoButton As System.Windows.Forms.Button
    ''' <summary>
    ''' Public WithEvents fields let outside code reach or replace each control, and WithEvents
    ''' moves any Handles wiring to the new instance on assignment.
    ''' </summary>
    Public WithEvents optScanOption1 As System.Windows.Forms.RadioButton
    Public WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents cmdEditProfile As System.Windows.Forms.Button
    Public WithEvents cmdNewProfile As System.Windows.Forms.Button
    ''' <summary>
    ''' DropDownList style allows only listed entries to be chosen, and the list starts with no
    ''' items.
    ''' </summary>
    Public WithEvents cboScanProfiles As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' CheckBoxes is on, so a node's check state is separate from which node is selected.
    ''' </summary>
    Public WithEvents tvwEnterprise As System.Windows.Forms.TreeView
    Public WithEvents optScanOption0 As System.Windows.Forms.RadioButton
    Public WithEvents Frame2 As System.Windows.Forms.GroupBox
    Friend WithEvents AddDomainsButton As System.Windows.Forms.ToolStripButton
    Public WithEvents cmdApplyTo As System.Windows.Forms.Button
    Public WithEvents cmdCancel As System.Windows.Forms.Button
    ''' <summary>
    ''' Set as AcceptButton, so Enter clicks it. It sets no DialogResult, unlike cmdCancel, whose
    ''' Cancel result closes the dialog.
    ''' </summary>
    Public WithEvents cmdOK As System.Windows.Forms.Button
    Public WithEvents FraSeparator As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' It is created on _components but given no tip text here.
    ''' </summary>
    Friend WithEvents InfoToolTip As System.Windows.Forms.ToolTip
    ''' <summary>
    ''' Starts hidden and covers the same area as tvwApplyToReports and most of tvwEnterprise, so
    ''' showing two of these trees at once stacks them.
    ''' </summary>
    Public WithEvents tvwSelected As System.Windows.Forms.TreeView
    Public WithEvents tvwApplyToReports As System.Windows.Forms.TreeView
    Public WithEvents lblDescription As System.Windows.Forms.Label
    ''' <summary>
    ''' Hosts only AddDomainsButton. CanOverflow is off, so items that do not fit are not moved to
    ''' an overflow menu.
    ''' </summary>
    Public WithEvents addstrip As System.Windows.Forms.ToolStrip

#Region "Properties"

    ''' <summary>
    ''' Plain storage with no checks; reads Nothing until a caller sets it.
    ''' </summary>
    Public Property SelectedBuiltinReportName() As String
        Get
            Return _builtinReportName
        End Get
        Set(ByVal value As String)
            _builtinReportName = value
        End Set
    End Property

#End Region
End Class
End Namespace
#End Region
