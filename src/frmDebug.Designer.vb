<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDebug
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
        Me.butRun = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.dtpDate = New System.Windows.Forms.DateTimePicker()
        Me.sllLog = New Valtatia.Logging.ScreenLogListener()
        Me.scContainer = New System.Windows.Forms.SplitContainer()
        Me.lbTasks = New ScheduledTaskListBox()
        Me.ssStatus = New System.Windows.Forms.StatusStrip()
        Me.tsslStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTest = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTestScheduler = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTestTestPlugins = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuConfig = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuConfigSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuConfigGlobalConfig = New System.Windows.Forms.ToolStripMenuItem()
        Me.butStartStopDaemon = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbProfile = New System.Windows.Forms.ComboBox()
        CType(Me.scContainer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scContainer.Panel1.SuspendLayout()
        Me.scContainer.Panel2.SuspendLayout()
        Me.scContainer.SuspendLayout()
        Me.ssStatus.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'butRun
        '
        Me.butRun.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butRun.Enabled = False
        Me.butRun.Location = New System.Drawing.Point(12, 578)
        Me.butRun.Name = "butRun"
        Me.butRun.Size = New System.Drawing.Size(683, 23)
        Me.butRun.TabIndex = 1
        Me.butRun.Text = "Run"
        Me.butRun.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 33)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(70, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Current Date:"
        '
        'dtpDate
        '
        Me.dtpDate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dtpDate.Location = New System.Drawing.Point(88, 27)
        Me.dtpDate.Name = "dtpDate"
        Me.dtpDate.Size = New System.Drawing.Size(499, 20)
        Me.dtpDate.TabIndex = 4
        '
        'sllLog
        '
        Me.sllLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sllLog.Location = New System.Drawing.Point(0, 0)
        Me.sllLog.Margin = New System.Windows.Forms.Padding(0)
        Me.sllLog.Name = "sllLog"
        Me.sllLog.Size = New System.Drawing.Size(683, 146)
        Me.sllLog.TabIndex = 5
        Me.sllLog.Text = "ScreenLogListener1"
        '
        'scContainer
        '
        Me.scContainer.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.scContainer.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.scContainer.Location = New System.Drawing.Point(12, 83)
        Me.scContainer.Name = "scContainer"
        Me.scContainer.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'scContainer.Panel1
        '
        Me.scContainer.Panel1.Controls.Add(Me.lbTasks)
        '
        'scContainer.Panel2
        '
        Me.scContainer.Panel2.Controls.Add(Me.sllLog)
        Me.scContainer.Size = New System.Drawing.Size(683, 489)
        Me.scContainer.SplitterDistance = 339
        Me.scContainer.TabIndex = 6
        '
        'lbTasks
        '
        Me.lbTasks.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbTasks.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.lbTasks.FormattingEnabled = True
        Me.lbTasks.IntegralHeight = False
        Me.lbTasks.Location = New System.Drawing.Point(0, 0)
        Me.lbTasks.Margin = New System.Windows.Forms.Padding(0)
        Me.lbTasks.Name = "lbTasks"
        Me.lbTasks.Size = New System.Drawing.Size(683, 339)
        Me.lbTasks.TabIndex = 0
        '
        'ssStatus
        '
        Me.ssStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsslStatus})
        Me.ssStatus.Location = New System.Drawing.Point(0, 604)
        Me.ssStatus.Name = "ssStatus"
        Me.ssStatus.Size = New System.Drawing.Size(707, 22)
        Me.ssStatus.TabIndex = 7
        Me.ssStatus.Text = "StatusStrip1"
        '
        'tsslStatus
        '
        Me.tsslStatus.Name = "tsslStatus"
        Me.tsslStatus.Size = New System.Drawing.Size(39, 17)
        Me.tsslStatus.Text = "Ready"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuTest, Me.mnuConfig})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(707, 24)
        Me.MenuStrip1.TabIndex = 9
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
        'mnuTest
        '
        Me.mnuTest.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTestScheduler, Me.mnuTestTestPlugins})
        Me.mnuTest.Name = "mnuTest"
        Me.mnuTest.Size = New System.Drawing.Size(39, 20)
        Me.mnuTest.Text = "&Test"
        '
        'mnuTestScheduler
        '
        Me.mnuTestScheduler.Name = "mnuTestScheduler"
        Me.mnuTestScheduler.Size = New System.Drawing.Size(145, 22)
        Me.mnuTestScheduler.Text = "&Scheduler..."
        '
        'mnuTestTestPlugins
        '
        Me.mnuTestTestPlugins.Enabled = False
        Me.mnuTestTestPlugins.Name = "mnuTestTestPlugins"
        Me.mnuTestTestPlugins.Size = New System.Drawing.Size(145, 22)
        Me.mnuTestTestPlugins.Text = "Test &Plugins..."
        '
        'mnuConfig
        '
        Me.mnuConfig.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuConfigSettings, Me.mnuConfigGlobalConfig})
        Me.mnuConfig.Name = "mnuConfig"
        Me.mnuConfig.Size = New System.Drawing.Size(55, 20)
        Me.mnuConfig.Text = "Config"
        '
        'mnuConfigSettings
        '
        Me.mnuConfigSettings.Name = "mnuConfigSettings"
        Me.mnuConfigSettings.Size = New System.Drawing.Size(180, 22)
        Me.mnuConfigSettings.Text = "&Settings..."
        '
        'mnuConfigGlobalConfig
        '
        Me.mnuConfigGlobalConfig.Enabled = False
        Me.mnuConfigGlobalConfig.Name = "mnuConfigGlobalConfig"
        Me.mnuConfigGlobalConfig.Size = New System.Drawing.Size(180, 22)
        Me.mnuConfigGlobalConfig.Text = "Global &Config..."
        '
        'butStartStopDaemon
        '
        Me.butStartStopDaemon.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butStartStopDaemon.Location = New System.Drawing.Point(593, 27)
        Me.butStartStopDaemon.Name = "butStartStopDaemon"
        Me.butStartStopDaemon.Size = New System.Drawing.Size(102, 23)
        Me.butStartStopDaemon.TabIndex = 10
        Me.butStartStopDaemon.Text = "Start Daemon"
        Me.butStartStopDaemon.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 59)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(39, 13)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "Profile:"
        '
        'cmbProfile
        '
        Me.cmbProfile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbProfile.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbProfile.FormattingEnabled = True
        Me.cmbProfile.Location = New System.Drawing.Point(88, 56)
        Me.cmbProfile.Name = "cmbProfile"
        Me.cmbProfile.Size = New System.Drawing.Size(607, 21)
        Me.cmbProfile.TabIndex = 12
        '
        'frmDebug
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(707, 626)
        Me.Controls.Add(Me.cmbProfile)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.butStartStopDaemon)
        Me.Controls.Add(Me.ssStatus)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.scContainer)
        Me.Controls.Add(Me.dtpDate)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.butRun)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmDebug"
        Me.Text = "PCS Service Debug"
        Me.scContainer.Panel1.ResumeLayout(False)
        Me.scContainer.Panel2.ResumeLayout(False)
        CType(Me.scContainer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scContainer.ResumeLayout(False)
        Me.ssStatus.ResumeLayout(False)
        Me.ssStatus.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lbTasks As ScheduledTaskListBox
    Friend WithEvents butRun As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents dtpDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents sllLog As Valtatia.Logging.ScreenLogListener
    Friend WithEvents scContainer As System.Windows.Forms.SplitContainer
    Friend WithEvents ssStatus As System.Windows.Forms.StatusStrip
    Friend WithEvents tsslStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTest As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTestScheduler As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents butStartStopDaemon As System.Windows.Forms.Button
    Friend WithEvents mnuConfig As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuConfigSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTestTestPlugins As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuConfigGlobalConfig As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbProfile As System.Windows.Forms.ComboBox
End Class
