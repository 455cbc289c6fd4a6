<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmServiceConfig
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbProfile = New System.Windows.Forms.ComboBox()
        Me.tcContainer = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.dgvTaskTypes = New System.Windows.Forms.DataGridView()
        Me.dcTaskType = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dcActive = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.txtTaskTypeUsage = New System.Windows.Forms.TextBox()
        Me.lblTaskTypeName = New System.Windows.Forms.Label()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.dgvTaskSchedules = New System.Windows.Forms.DataGridView()
        Me.dcTaskDescription = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dcScheduleType = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dcPriority = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewCheckBoxColumn1 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.tsbTaskAdd = New System.Windows.Forms.ToolStripButton()
        Me.tsbTaskEdit = New System.Windows.Forms.ToolStripButton()
        Me.tsbTaskDelete = New System.Windows.Forms.ToolStripButton()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuConfig = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuConfigSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuConfigEmail = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTools = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuToolsDatabaseUpgrade = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.tcContainer.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.dgvTaskTypes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        CType(Me.dgvTaskSchedules, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ToolStrip1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 30)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(39, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Profile:"
        '
        'cmbProfile
        '
        Me.cmbProfile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbProfile.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbProfile.FormattingEnabled = True
        Me.cmbProfile.Location = New System.Drawing.Point(57, 27)
        Me.cmbProfile.Name = "cmbProfile"
        Me.cmbProfile.Size = New System.Drawing.Size(717, 21)
        Me.cmbProfile.TabIndex = 1
        '
        'tcContainer
        '
        Me.tcContainer.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tcContainer.Controls.Add(Me.TabPage1)
        Me.tcContainer.Controls.Add(Me.TabPage2)
        Me.tcContainer.Enabled = False
        Me.tcContainer.Location = New System.Drawing.Point(12, 54)
        Me.tcContainer.Name = "tcContainer"
        Me.tcContainer.SelectedIndex = 0
        Me.tcContainer.Size = New System.Drawing.Size(762, 428)
        Me.tcContainer.TabIndex = 2
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.SplitContainer1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(754, 402)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Task Types"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer1.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.dgvTaskTypes)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.BackColor = System.Drawing.SystemColors.Window
        Me.SplitContainer1.Panel2.Controls.Add(Me.Panel1)
        Me.SplitContainer1.Size = New System.Drawing.Size(748, 396)
        Me.SplitContainer1.SplitterDistance = 305
        Me.SplitContainer1.TabIndex = 4
        '
        'dgvTaskTypes
        '
        Me.dgvTaskTypes.AllowUserToAddRows = False
        Me.dgvTaskTypes.AllowUserToDeleteRows = False
        Me.dgvTaskTypes.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvTaskTypes.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.dcTaskType, Me.dcActive})
        Me.dgvTaskTypes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvTaskTypes.Location = New System.Drawing.Point(0, 0)
        Me.dgvTaskTypes.MultiSelect = False
        Me.dgvTaskTypes.Name = "dgvTaskTypes"
        Me.dgvTaskTypes.RowHeadersVisible = False
        Me.dgvTaskTypes.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvTaskTypes.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvTaskTypes.ShowEditingIcon = False
        Me.dgvTaskTypes.Size = New System.Drawing.Size(748, 305)
        Me.dgvTaskTypes.TabIndex = 0
        '
        'dcTaskType
        '
        Me.dcTaskType.DataPropertyName = "Description"
        Me.dcTaskType.HeaderText = "Task Type"
        Me.dcTaskType.Name = "dcTaskType"
        Me.dcTaskType.Width = 250
        '
        'dcActive
        '
        Me.dcActive.DataPropertyName = "Active"
        Me.dcActive.HeaderText = "Active"
        Me.dcActive.Name = "dcActive"
        Me.dcActive.Width = 60
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.txtTaskTypeUsage)
        Me.Panel1.Controls.Add(Me.lblTaskTypeName)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(748, 87)
        Me.Panel1.TabIndex = 4
        '
        'txtTaskTypeUsage
        '
        Me.txtTaskTypeUsage.BackColor = System.Drawing.SystemColors.Window
        Me.txtTaskTypeUsage.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtTaskTypeUsage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtTaskTypeUsage.Location = New System.Drawing.Point(0, 16)
        Me.txtTaskTypeUsage.Multiline = True
        Me.txtTaskTypeUsage.Name = "txtTaskTypeUsage"
        Me.txtTaskTypeUsage.ReadOnly = True
        Me.txtTaskTypeUsage.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtTaskTypeUsage.Size = New System.Drawing.Size(746, 69)
        Me.txtTaskTypeUsage.TabIndex = 1
        '
        'lblTaskTypeName
        '
        Me.lblTaskTypeName.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblTaskTypeName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTaskTypeName.Location = New System.Drawing.Point(0, 0)
        Me.lblTaskTypeName.Name = "lblTaskTypeName"
        Me.lblTaskTypeName.Size = New System.Drawing.Size(746, 16)
        Me.lblTaskTypeName.TabIndex = 0
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.dgvTaskSchedules)
        Me.TabPage2.Controls.Add(Me.ToolStrip1)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(754, 402)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Schedule Entries"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'dgvTaskSchedules
        '
        Me.dgvTaskSchedules.AllowUserToAddRows = False
        Me.dgvTaskSchedules.AllowUserToDeleteRows = False
        Me.dgvTaskSchedules.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvTaskSchedules.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.dcTaskDescription, Me.DataGridViewTextBoxColumn1, Me.dcScheduleType, Me.dcPriority, Me.DataGridViewCheckBoxColumn1})
        Me.dgvTaskSchedules.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvTaskSchedules.Location = New System.Drawing.Point(3, 28)
        Me.dgvTaskSchedules.MultiSelect = False
        Me.dgvTaskSchedules.Name = "dgvTaskSchedules"
        Me.dgvTaskSchedules.ReadOnly = True
        Me.dgvTaskSchedules.RowHeadersVisible = False
        Me.dgvTaskSchedules.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvTaskSchedules.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvTaskSchedules.ShowEditingIcon = False
        Me.dgvTaskSchedules.Size = New System.Drawing.Size(748, 371)
        Me.dgvTaskSchedules.TabIndex = 1
        '
        'dcTaskDescription
        '
        Me.dcTaskDescription.DataPropertyName = "ServiceTasksDescription"
        Me.dcTaskDescription.HeaderText = "Name"
        Me.dcTaskDescription.Name = "dcTaskDescription"
        Me.dcTaskDescription.ReadOnly = True
        Me.dcTaskDescription.Width = 200
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.DataPropertyName = "ServiceTasksTypeDescription"
        Me.DataGridViewTextBoxColumn1.HeaderText = "Task Type"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        Me.DataGridViewTextBoxColumn1.Width = 250
        '
        'dcScheduleType
        '
        Me.dcScheduleType.DataPropertyName = "ScheduleType"
        Me.dcScheduleType.HeaderText = "Sched Type"
        Me.dcScheduleType.Name = "dcScheduleType"
        Me.dcScheduleType.ReadOnly = True
        '
        'dcPriority
        '
        Me.dcPriority.DataPropertyName = "ServiceTasksPriority"
        Me.dcPriority.HeaderText = "Priority"
        Me.dcPriority.Name = "dcPriority"
        Me.dcPriority.ReadOnly = True
        '
        'DataGridViewCheckBoxColumn1
        '
        Me.DataGridViewCheckBoxColumn1.DataPropertyName = "ServiceTasksActive"
        Me.DataGridViewCheckBoxColumn1.HeaderText = "Active"
        Me.DataGridViewCheckBoxColumn1.Name = "DataGridViewCheckBoxColumn1"
        Me.DataGridViewCheckBoxColumn1.ReadOnly = True
        Me.DataGridViewCheckBoxColumn1.Width = 60
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbTaskAdd, Me.tsbTaskEdit, Me.tsbTaskDelete})
        Me.ToolStrip1.Location = New System.Drawing.Point(3, 3)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(748, 25)
        Me.ToolStrip1.TabIndex = 2
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'tsbTaskAdd
        '
        Me.tsbTaskAdd.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbTaskAdd.Image = Global.My.Resources.Resources.Add
        Me.tsbTaskAdd.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbTaskAdd.Name = "tsbTaskAdd"
        Me.tsbTaskAdd.Size = New System.Drawing.Size(23, 22)
        Me.tsbTaskAdd.Text = "Add Task"
        '
        'tsbTaskEdit
        '
        Me.tsbTaskEdit.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbTaskEdit.Enabled = False
        Me.tsbTaskEdit.Image = Global.My.Resources.Resources.Edit
        Me.tsbTaskEdit.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbTaskEdit.Name = "tsbTaskEdit"
        Me.tsbTaskEdit.Size = New System.Drawing.Size(23, 22)
        Me.tsbTaskEdit.Text = "Edit Task"
        '
        'tsbTaskDelete
        '
        Me.tsbTaskDelete.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbTaskDelete.Enabled = False
        Me.tsbTaskDelete.Image = Global.My.Resources.Resources.Delete
        Me.tsbTaskDelete.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbTaskDelete.Name = "tsbTaskDelete"
        Me.tsbTaskDelete.Size = New System.Drawing.Size(23, 22)
        Me.tsbTaskDelete.Text = "Delete Task"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuConfig, Me.mnuTools, Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(786, 24)
        Me.MenuStrip1.TabIndex = 4
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileExit})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(37, 20)
        Me.mnuFile.Text = "&File"
        '
        'mnuFileExit
        '
        Me.mnuFileExit.Name = "mnuFileExit"
        Me.mnuFileExit.Size = New System.Drawing.Size(93, 22)
        Me.mnuFileExit.Text = "E&xit"
        '
        'mnuConfig
        '
        Me.mnuConfig.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuConfigSettings, Me.mnuConfigEmail})
        Me.mnuConfig.Name = "mnuConfig"
        Me.mnuConfig.Size = New System.Drawing.Size(93, 20)
        Me.mnuConfig.Text = "&Configuration"
        '
        'mnuConfigSettings
        '
        Me.mnuConfigSettings.Name = "mnuConfigSettings"
        Me.mnuConfigSettings.Size = New System.Drawing.Size(180, 22)
        Me.mnuConfigSettings.Text = "&Settings..."
        '
        'mnuConfigEmail
        '
        Me.mnuConfigEmail.Name = "mnuConfigEmail"
        Me.mnuConfigEmail.Size = New System.Drawing.Size(180, 22)
        Me.mnuConfigEmail.Text = "&Email Settings..."
        '
        'mnuTools
        '
        Me.mnuTools.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuToolsDatabaseUpgrade})
        Me.mnuTools.Name = "mnuTools"
        Me.mnuTools.Size = New System.Drawing.Size(46, 20)
        Me.mnuTools.Text = "&Tools"
        '
        'mnuToolsDatabaseUpgrade
        '
        Me.mnuToolsDatabaseUpgrade.Name = "mnuToolsDatabaseUpgrade"
        Me.mnuToolsDatabaseUpgrade.Size = New System.Drawing.Size(180, 22)
        Me.mnuToolsDatabaseUpgrade.Text = "Database &Upgrade..."
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpAbout})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem.Text = "&Help"
        '
        'mnuHelpAbout
        '
        Me.mnuHelpAbout.Name = "mnuHelpAbout"
        Me.mnuHelpAbout.Size = New System.Drawing.Size(113, 22)
        Me.mnuHelpAbout.Text = "&About.."
        '
        'frmServiceConfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(786, 494)
        Me.Controls.Add(Me.tcContainer)
        Me.Controls.Add(Me.cmbProfile)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmServiceConfig"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "PCS Service Config"
        Me.tcContainer.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.dgvTaskTypes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        CType(Me.dgvTaskSchedules, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbProfile As System.Windows.Forms.ComboBox
    Friend WithEvents tcContainer As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents dgvTaskTypes As System.Windows.Forms.DataGridView
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents txtTaskTypeUsage As System.Windows.Forms.TextBox
    Friend WithEvents lblTaskTypeName As System.Windows.Forms.Label
    Friend WithEvents dcTaskType As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dcActive As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents dgvTaskSchedules As System.Windows.Forms.DataGridView
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbTaskAdd As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbTaskEdit As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbTaskDelete As System.Windows.Forms.ToolStripButton
    Friend WithEvents dcTaskDescription As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dcScheduleType As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dcPriority As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewCheckBoxColumn1 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuConfig As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuConfigSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTools As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToolsDatabaseUpgrade As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuConfigEmail As System.Windows.Forms.ToolStripMenuItem
End Class
