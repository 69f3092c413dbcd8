<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class ReportExportForm
   Inherits System.Windows.Forms.Form

   Private _activationStarted As Boolean
   Private _statusText As String
   Private _connection As Object
   Private _initializationOk As Boolean
   Private _recordset As Object
   Private _printerName As String
   Private _evalMessage As String
   Private _hasDetailedOption As Short
   Private _hasSummaryOption As Short
   Private _isExporting As Boolean
   Private _taskName As String
   Private _exportFolder As String
   Private _hostPrefix As String
   Private _progressControl As SELLETOSchedule.VssProgressControl
   Private _isCancelled As Boolean
   Private _enumMode As Integer
   Private _maxPages As Short
   Private _isMinimized As Boolean
   Private _isValid As Boolean
   Private _lastDbName As String
   Private _lastQuery As String
   Private _evalType As SELLETOCommon.mGlob.VSSEvalType
   Private _sqlExportInfo As SELLETOCommon.SQLExportInfo
   Private _ValidatorInfo As SELLETOCommon.ValidatorStreamInfo

   Private Declare Ansi Function HideCaret Lib "user32" (ByVal hWnd As Integer) As Integer

#Region "Windows Form Designer generated code "
   <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not _components Is Nothing Then
                _components.Dispose()
            End If
        End If
      MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
   Private _components As System.ComponentModel.IContainer
   Public ToolTip1 As System.Windows.Forms.ToolTip
   Public WithEvents txtFolderName As System.Windows.Forms.TextBox
   Public WithEvents txtStatus As System.Windows.Forms.TextBox
   Public WithEvents LblStatus As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
      Me._components = New System.ComponentModel.Container()
      Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ReportExportForm))
      Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
      Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
      Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
      Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
      Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me._components)
      Me.txtFolderName = New System.Windows.Forms.TextBox()
      Me.txtStatus = New System.Windows.Forms.TextBox()
      Me.LblStatus = New System.Windows.Forms.Label()
      Me.ResultGrid = New System.Windows.Forms.DataGridView()
      Me.FirstColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
      Me.SecondColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
      Me.vssProgBar = New System.Windows.Forms.DataGridView()
      Me.NTFSSANotification = New System.Windows.Forms.NotifyIcon(Me._components)
      Me.NTFSSAMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me._components)
      Me.HideMenuItem = New System.Windows.Forms.ToolStripMenuItem()
      Me.ShowMenuItem = New System.Windows.Forms.ToolStripMenuItem()
      CType(Me.ResultGrid, System.ComponentModel.ISupportInitialize).BeginInit()
      CType(Me.vssProgBar, System.ComponentModel.ISupportInitialize).BeginInit()
      Me.NTFSSAMenuStrip.SuspendLayout()
      Me.SuspendLayout()
      '
      'txtFolderName
      '
      Me.txtFolderName.AcceptsReturn = True
      Me.txtFolderName.BackColor = System.Drawing.SystemColors.Control
      Me.txtFolderName.BorderStyle = System.Windows.Forms.BorderStyle.None
      Me.txtFolderName.Cursor = System.Windows.Forms.Cursors.IBeam
      Me.txtFolderName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.txtFolderName.ForeColor = System.Drawing.SystemColors.WindowText
      Me.txtFolderName.Location = New System.Drawing.Point(2, 35)
      Me.txtFolderName.MaxLength = 0
      Me.txtFolderName.Multiline = True
      Me.txtFolderName.Name = "txtFolderName"
      Me.txtFolderName.ReadOnly = True
      Me.txtFolderName.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.txtFolderName.Size = New System.Drawing.Size(319, 70)
      Me.txtFolderName.TabIndex = 3
      Me.txtFolderName.Text = "Text1" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Text2" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Text3" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
      '
      'txtStatus
      '
      Me.txtStatus.AcceptsReturn = True
      Me.txtStatus.BackColor = System.Drawing.SystemColors.Control
      Me.txtStatus.BorderStyle = System.Windows.Forms.BorderStyle.None
      Me.txtStatus.Cursor = System.Windows.Forms.Cursors.IBeam
      Me.txtStatus.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.txtStatus.ForeColor = System.Drawing.SystemColors.WindowText
      Me.txtStatus.Location = New System.Drawing.Point(2, 4)
      Me.txtStatus.MaxLength = 0
      Me.txtStatus.Multiline = True
      Me.txtStatus.Name = "txtStatus"
      Me.txtStatus.ReadOnly = True
      Me.txtStatus.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.txtStatus.Size = New System.Drawing.Size(319, 31)
      Me.txtStatus.TabIndex = 2
      Me.txtStatus.Text = "Text1" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Text2" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
      '
      'LblStatus
      '
      Me.LblStatus.BackColor = System.Drawing.SystemColors.Control
      Me.LblStatus.Cursor = System.Windows.Forms.Cursors.Default
      Me.LblStatus.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.LblStatus.ForeColor = System.Drawing.SystemColors.ControlText
      Me.LblStatus.Location = New System.Drawing.Point(8, 15)
      Me.LblStatus.Name = "LblStatus"
      Me.LblStatus.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.LblStatus.Size = New System.Drawing.Size(305, 47)
      Me.LblStatus.TabIndex = 0
      Me.LblStatus.Text = "Status : "
      '
      'ResultGrid
      '
      Me.ResultGrid.AllowUserToAddRows = False
      DataGridViewCellStyle1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.ResultGrid.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
      Me.ResultGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
      Me.ResultGrid.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
      Me.ResultGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.FirstColumn, Me.SecondColumn})
      DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
      DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
      DataGridViewCellStyle2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
      DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
      DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
      DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
      Me.ResultGrid.DefaultCellStyle = DataGridViewCellStyle2
      Me.ResultGrid.Location = New System.Drawing.Point(200, 88)
      Me.ResultGrid.MultiSelect = False
      Me.ResultGrid.Name = "Grd1"
      Me.ResultGrid.ReadOnly = True
      Me.ResultGrid.RowHeadersVisible = False
      DataGridViewCellStyle3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.ResultGrid.RowsDefaultCellStyle = DataGridViewCellStyle3
      Me.ResultGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
      Me.ResultGrid.Size = New System.Drawing.Size(121, 49)
      Me.ResultGrid.TabIndex = 4
      Me.ResultGrid.Visible = False
      '
      'FirstColumn
      '
      Me.FirstColumn.HeaderText = "Column1"
      Me.FirstColumn.Name = "DataGridViewTextBoxColumn3"
      Me.FirstColumn.ReadOnly = True
      '
      'SecondColumn
      '
      Me.SecondColumn.HeaderText = "Column2"
      Me.SecondColumn.Name = "DataGridViewTextBoxColumn4"
      Me.SecondColumn.ReadOnly = True
      '
      'vssProgBar
      '
      Me.vssProgBar.AllowUserToAddRows = False
      Me.vssProgBar.AllowUserToResizeColumns = False
      Me.vssProgBar.AllowUserToResizeRows = False
      Me.vssProgBar.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
      Me.vssProgBar.BackgroundColor = System.Drawing.SystemColors.Control
      Me.vssProgBar.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
      Me.vssProgBar.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
      Me.vssProgBar.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
      Me.vssProgBar.ColumnHeadersVisible = False
      DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
      DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
      DataGridViewCellStyle4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.ControlText
      DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.HotTrack
      DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
      DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
      Me.vssProgBar.DefaultCellStyle = DataGridViewCellStyle4
      Me.vssProgBar.GridColor = System.Drawing.SystemColors.Control
      Me.vssProgBar.Location = New System.Drawing.Point(0, 88)
      Me.vssProgBar.Name = "vssProgBar"
      Me.vssProgBar.RowHeadersVisible = False
      Me.vssProgBar.ScrollBars = System.Windows.Forms.ScrollBars.None
      Me.vssProgBar.Size = New System.Drawing.Size(323, 19)
      Me.vssProgBar.TabIndex = 12
      '
      'NTFSSANotification
      '
      Me.NTFSSANotification.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
      Me.NTFSSANotification.BalloonTipText = "SELLETO Scheduler"
      Me.NTFSSANotification.BalloonTipTitle = "SELLETO"
      Me.NTFSSANotification.ContextMenuStrip = Me.NTFSSAMenuStrip
      Me.NTFSSANotification.Icon = CType(resources.GetObject("NTFSSANotification.Icon"), System.Drawing.Icon)
      Me.NTFSSANotification.Text = "SELLETO Scheduler"
      Me.NTFSSANotification.Visible = True
      '
      'NTFSSAMenuStrip
      '
      Me.NTFSSAMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.HideMenuItem, Me.ShowMenuItem})
      Me.NTFSSAMenuStrip.Name = "SELLETOMenuStrip"
      Me.NTFSSAMenuStrip.Size = New System.Drawing.Size(104, 48)
      '
      'HideMenuItem
      '
      Me.HideMenuItem.Name = "HideMenuItem"
      Me.HideMenuItem.Size = New System.Drawing.Size(103, 22)
      Me.HideMenuItem.Text = "Hide"
      '
      'ShowMenuItem
      '
      Me.ShowMenuItem.Name = "ShowMenuItem"
      Me.ShowMenuItem.Size = New System.Drawing.Size(103, 22)
      Me.ShowMenuItem.Text = "Show"
      '
      'frmExporter
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.BackColor = System.Drawing.SystemColors.Control
      Me.ClientSize = New System.Drawing.Size(323, 107)
      Me.ControlBox = False
      Me.Controls.Add(Me.vssProgBar)
      Me.Controls.Add(Me.txtFolderName)
      Me.Controls.Add(Me.txtStatus)
      Me.Controls.Add(Me.LblStatus)
      Me.Controls.Add(Me.ResultGrid)
      Me.Cursor = System.Windows.Forms.Cursors.Default
      Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
      Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
      Me.Location = New System.Drawing.Point(3, 22)
      Me.MaximizeBox = False
      Me.MinimizeBox = False
      Me.Name = "frmExporter"
      Me.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.ShowInTaskbar = False
      Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
      Me.Text = "Scheduled Report Generator"
      CType(Me.ResultGrid, System.ComponentModel.ISupportInitialize).EndInit()
      CType(Me.vssProgBar, System.ComponentModel.ISupportInitialize).EndInit()
      Me.NTFSSAMenuStrip.ResumeLayout(False)
      Me.ResumeLayout(False)
      Me.PerformLayout()

   End Sub
   Public WithEvents ResultGrid As System.Windows.Forms.DataGridView
   Friend WithEvents FirstColumn As System.Windows.Forms.DataGridViewTextBoxColumn
   Friend WithEvents SecondColumn As System.Windows.Forms.DataGridViewTextBoxColumn
   Public WithEvents vssProgBar As System.Windows.Forms.DataGridView
   Public WithEvents NTFSSANotification As System.Windows.Forms.NotifyIcon
   Friend WithEvents NTFSSAMenuStrip As System.Windows.Forms.ContextMenuStrip
   Public WithEvents HideMenuItem As System.Windows.Forms.ToolStripMenuItem
   Public WithEvents ShowMenuItem As System.Windows.Forms.ToolStripMenuItem
#End Region 

   Public Property ValidatorInfo() As SELLETOCommon.ValidatorStreamInfo
      Get
         Return _ValidatorInfo
      End Get
      Set(ByVal value As SELLETOCommon.ValidatorStreamInfo)
         _ValidatorInfo = value
      End Set
   End Property
End Class
