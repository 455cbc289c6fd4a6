<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmServiceTaskEditor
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
        Me.cmbServiceTasksTypeID = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtServiceTasksDescription = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.dtpServiceTasksScheduleDate = New System.Windows.Forms.DateTimePicker()
        Me.dtpServiceTasksScheduleTime = New System.Windows.Forms.DateTimePicker()
        Me.chkServiceTasksActive = New System.Windows.Forms.CheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.nudServiceTasksPriority = New System.Windows.Forms.NumericUpDown()
        Me.txtServiceTasksParameters = New System.Windows.Forms.TextBox()
        Me.butOk = New System.Windows.Forms.Button()
        Me.butCancel = New System.Windows.Forms.Button()
        Me.lblScheduleTime = New System.Windows.Forms.Label()
        Me.dtpScheduleTime = New System.Windows.Forms.DateTimePicker()
        Me.lblScheduleDays = New System.Windows.Forms.Label()
        Me.nudScheduleTimeMinutes = New System.Windows.Forms.NumericUpDown()
        Me.lblScheduleTimeMinutes = New System.Windows.Forms.Label()
        Me.clbScheduleDays = New System.Windows.Forms.CheckedListBox()
        Me.cmbScheduleType = New System.Windows.Forms.ComboBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.cpgParams = New CustomPropertyGrid()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.nudServiceTasksPriority, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudScheduleTimeMinutes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 41)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(61, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Task Type:"
        '
        'cmbServiceTasksTypeID
        '
        Me.cmbServiceTasksTypeID.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbServiceTasksTypeID.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbServiceTasksTypeID.FormattingEnabled = True
        Me.cmbServiceTasksTypeID.Location = New System.Drawing.Point(110, 38)
        Me.cmbServiceTasksTypeID.Name = "cmbServiceTasksTypeID"
        Me.cmbServiceTasksTypeID.Size = New System.Drawing.Size(573, 21)
        Me.cmbServiceTasksTypeID.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 15)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(65, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Task Name:"
        '
        'txtServiceTasksDescription
        '
        Me.txtServiceTasksDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtServiceTasksDescription.Location = New System.Drawing.Point(110, 12)
        Me.txtServiceTasksDescription.Name = "txtServiceTasksDescription"
        Me.txtServiceTasksDescription.Size = New System.Drawing.Size(573, 20)
        Me.txtServiceTasksDescription.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 91)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Next Run:"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.dtpServiceTasksScheduleDate, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.dtpServiceTasksScheduleTime, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(105, 85)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(552, 22)
        Me.TableLayoutPanel1.TabIndex = 5
        '
        'dtpServiceTasksScheduleDate
        '
        Me.dtpServiceTasksScheduleDate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dtpServiceTasksScheduleDate.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtpServiceTasksScheduleDate.Location = New System.Drawing.Point(0, 0)
        Me.dtpServiceTasksScheduleDate.Margin = New System.Windows.Forms.Padding(0)
        Me.dtpServiceTasksScheduleDate.Name = "dtpServiceTasksScheduleDate"
        Me.dtpServiceTasksScheduleDate.Size = New System.Drawing.Size(276, 20)
        Me.dtpServiceTasksScheduleDate.TabIndex = 0
        '
        'dtpServiceTasksScheduleTime
        '
        Me.dtpServiceTasksScheduleTime.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dtpServiceTasksScheduleTime.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtpServiceTasksScheduleTime.Location = New System.Drawing.Point(276, 0)
        Me.dtpServiceTasksScheduleTime.Margin = New System.Windows.Forms.Padding(0)
        Me.dtpServiceTasksScheduleTime.Name = "dtpServiceTasksScheduleTime"
        Me.dtpServiceTasksScheduleTime.ShowUpDown = True
        Me.dtpServiceTasksScheduleTime.Size = New System.Drawing.Size(276, 20)
        Me.dtpServiceTasksScheduleTime.TabIndex = 1
        '
        'chkServiceTasksActive
        '
        Me.chkServiceTasksActive.AutoSize = True
        Me.chkServiceTasksActive.Location = New System.Drawing.Point(110, 65)
        Me.chkServiceTasksActive.Name = "chkServiceTasksActive"
        Me.chkServiceTasksActive.Size = New System.Drawing.Size(56, 17)
        Me.chkServiceTasksActive.TabIndex = 7
        Me.chkServiceTasksActive.Text = "Active"
        Me.chkServiceTasksActive.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(5, 115)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(41, 13)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Priority:"
        '
        'nudServiceTasksPriority
        '
        Me.nudServiceTasksPriority.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.nudServiceTasksPriority.Location = New System.Drawing.Point(105, 113)
        Me.nudServiceTasksPriority.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.nudServiceTasksPriority.Name = "nudServiceTasksPriority"
        Me.nudServiceTasksPriority.Size = New System.Drawing.Size(552, 20)
        Me.nudServiceTasksPriority.TabIndex = 9
        '
        'txtServiceTasksParameters
        '
        Me.txtServiceTasksParameters.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtServiceTasksParameters.Location = New System.Drawing.Point(0, 13)
        Me.txtServiceTasksParameters.Multiline = True
        Me.txtServiceTasksParameters.Name = "txtServiceTasksParameters"
        Me.txtServiceTasksParameters.Size = New System.Drawing.Size(657, 49)
        Me.txtServiceTasksParameters.TabIndex = 11
        '
        'butOk
        '
        Me.butOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.butOk.Location = New System.Drawing.Point(527, 446)
        Me.butOk.Name = "butOk"
        Me.butOk.Size = New System.Drawing.Size(75, 23)
        Me.butOk.TabIndex = 12
        Me.butOk.Text = "&OK"
        Me.butOk.UseVisualStyleBackColor = True
        '
        'butCancel
        '
        Me.butCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.butCancel.Location = New System.Drawing.Point(608, 446)
        Me.butCancel.Name = "butCancel"
        Me.butCancel.Size = New System.Drawing.Size(75, 23)
        Me.butCancel.TabIndex = 13
        Me.butCancel.Text = "&Cancel"
        Me.butCancel.UseVisualStyleBackColor = True
        '
        'lblScheduleTime
        '
        Me.lblScheduleTime.AutoSize = True
        Me.lblScheduleTime.Location = New System.Drawing.Point(6, 65)
        Me.lblScheduleTime.Name = "lblScheduleTime"
        Me.lblScheduleTime.Size = New System.Drawing.Size(81, 13)
        Me.lblScheduleTime.TabIndex = 14
        Me.lblScheduleTime.Text = "Schedule Time:"
        '
        'dtpScheduleTime
        '
        Me.dtpScheduleTime.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dtpScheduleTime.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtpScheduleTime.Location = New System.Drawing.Point(105, 59)
        Me.dtpScheduleTime.Name = "dtpScheduleTime"
        Me.dtpScheduleTime.ShowUpDown = True
        Me.dtpScheduleTime.Size = New System.Drawing.Size(552, 20)
        Me.dtpScheduleTime.TabIndex = 15
        '
        'lblScheduleDays
        '
        Me.lblScheduleDays.AutoSize = True
        Me.lblScheduleDays.Location = New System.Drawing.Point(6, 148)
        Me.lblScheduleDays.Name = "lblScheduleDays"
        Me.lblScheduleDays.Size = New System.Drawing.Size(82, 13)
        Me.lblScheduleDays.TabIndex = 16
        Me.lblScheduleDays.Text = "Schedule Days:"
        '
        'nudScheduleTimeMinutes
        '
        Me.nudScheduleTimeMinutes.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.nudScheduleTimeMinutes.Location = New System.Drawing.Point(105, 33)
        Me.nudScheduleTimeMinutes.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.nudScheduleTimeMinutes.Name = "nudScheduleTimeMinutes"
        Me.nudScheduleTimeMinutes.Size = New System.Drawing.Size(552, 20)
        Me.nudScheduleTimeMinutes.TabIndex = 17
        '
        'lblScheduleTimeMinutes
        '
        Me.lblScheduleTimeMinutes.AutoSize = True
        Me.lblScheduleTimeMinutes.Location = New System.Drawing.Point(6, 35)
        Me.lblScheduleTimeMinutes.Name = "lblScheduleTimeMinutes"
        Me.lblScheduleTimeMinutes.Size = New System.Drawing.Size(93, 13)
        Me.lblScheduleTimeMinutes.TabIndex = 18
        Me.lblScheduleTimeMinutes.Text = "Schedule Interval:"
        '
        'clbScheduleDays
        '
        Me.clbScheduleDays.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.clbScheduleDays.CheckOnClick = True
        Me.clbScheduleDays.FormattingEnabled = True
        Me.clbScheduleDays.Items.AddRange(New Object() {"Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"})
        Me.clbScheduleDays.Location = New System.Drawing.Point(105, 139)
        Me.clbScheduleDays.Name = "clbScheduleDays"
        Me.clbScheduleDays.Size = New System.Drawing.Size(552, 109)
        Me.clbScheduleDays.TabIndex = 19
        '
        'cmbScheduleType
        '
        Me.cmbScheduleType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbScheduleType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbScheduleType.FormattingEnabled = True
        Me.cmbScheduleType.Items.AddRange(New Object() {"Timed", "Auto Picking", "Daily", "Weekly", "Monthly"})
        Me.cmbScheduleType.Location = New System.Drawing.Point(105, 6)
        Me.cmbScheduleType.Name = "cmbScheduleType"
        Me.cmbScheduleType.Size = New System.Drawing.Size(552, 21)
        Me.cmbScheduleType.TabIndex = 21
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(6, 9)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(82, 13)
        Me.Label9.TabIndex = 20
        Me.Label9.Text = "Schedule Type:"
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(12, 88)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(671, 352)
        Me.TabControl1.TabIndex = 22
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.cmbScheduleType)
        Me.TabPage1.Controls.Add(Me.Label9)
        Me.TabPage1.Controls.Add(Me.lblScheduleTime)
        Me.TabPage1.Controls.Add(Me.lblScheduleTimeMinutes)
        Me.TabPage1.Controls.Add(Me.lblScheduleDays)
        Me.TabPage1.Controls.Add(Me.clbScheduleDays)
        Me.TabPage1.Controls.Add(Me.nudServiceTasksPriority)
        Me.TabPage1.Controls.Add(Me.dtpScheduleTime)
        Me.TabPage1.Controls.Add(Me.Label4)
        Me.TabPage1.Controls.Add(Me.nudScheduleTimeMinutes)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.TableLayoutPanel1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(663, 326)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Schedule"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.SplitContainer1)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(663, 326)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Parameters"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.cpgParams)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label5)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.txtServiceTasksParameters)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Label6)
        Me.SplitContainer1.Size = New System.Drawing.Size(657, 320)
        Me.SplitContainer1.SplitterDistance = 254
        Me.SplitContainer1.TabIndex = 22
        '
        'cpgParams
        '
        Me.cpgParams.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cpgParams.Location = New System.Drawing.Point(0, 13)
        Me.cpgParams.Name = "cpgParams"
        Me.cpgParams.Size = New System.Drawing.Size(657, 241)
        Me.cpgParams.TabIndex = 21
        Me.cpgParams.ToolbarVisible = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label5.Location = New System.Drawing.Point(0, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(63, 13)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "Parameters:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label6.Location = New System.Drawing.Point(0, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(88, 13)
        Me.Label6.TabIndex = 1
        Me.Label6.Text = "Parameter String:"
        '
        'frmServiceTaskEditor
        '
        Me.AcceptButton = Me.butOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.butCancel
        Me.ClientSize = New System.Drawing.Size(695, 481)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.butCancel)
        Me.Controls.Add(Me.butOk)
        Me.Controls.Add(Me.chkServiceTasksActive)
        Me.Controls.Add(Me.txtServiceTasksDescription)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cmbServiceTasksTypeID)
        Me.Controls.Add(Me.Label1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmServiceTaskEditor"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Service Task Editor"
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.nudServiceTasksPriority, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudScheduleTimeMinutes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbServiceTasksTypeID As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtServiceTasksDescription As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents dtpServiceTasksScheduleDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtpServiceTasksScheduleTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents chkServiceTasksActive As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents nudServiceTasksPriority As System.Windows.Forms.NumericUpDown
    Friend WithEvents txtServiceTasksParameters As System.Windows.Forms.TextBox
    Friend WithEvents butOk As System.Windows.Forms.Button
    Friend WithEvents butCancel As System.Windows.Forms.Button
    Friend WithEvents lblScheduleTime As System.Windows.Forms.Label
    Friend WithEvents dtpScheduleTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblScheduleDays As System.Windows.Forms.Label
    Friend WithEvents nudScheduleTimeMinutes As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblScheduleTimeMinutes As System.Windows.Forms.Label
    Friend WithEvents clbScheduleDays As System.Windows.Forms.CheckedListBox
    Friend WithEvents cmbScheduleType As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents cpgParams As CustomPropertyGrid
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
End Class
