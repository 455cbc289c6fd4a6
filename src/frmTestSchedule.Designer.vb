<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmTestSchedule
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()>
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
	<System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.dgvSchedules = New System.Windows.Forms.DataGridView()
        Me.dtpDate = New System.Windows.Forms.DateTimePicker()
        Me.dtpTime = New System.Windows.Forms.DateTimePicker()
        Me.butTrigger = New System.Windows.Forms.Button()
        Me.butReset = New System.Windows.Forms.Button()
        CType(Me.dgvSchedules, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgvSchedules
        '
        Me.dgvSchedules.AllowUserToAddRows = False
        Me.dgvSchedules.AllowUserToDeleteRows = False
        Me.dgvSchedules.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvSchedules.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvSchedules.Location = New System.Drawing.Point(12, 38)
        Me.dgvSchedules.Name = "dgvSchedules"
        Me.dgvSchedules.ReadOnly = True
        Me.dgvSchedules.Size = New System.Drawing.Size(776, 371)
        Me.dgvSchedules.TabIndex = 0
        '
        'dtpDate
        '
        Me.dtpDate.CustomFormat = "yyyy/MM/dd"
        Me.dtpDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpDate.Location = New System.Drawing.Point(12, 12)
        Me.dtpDate.Name = "dtpDate"
        Me.dtpDate.Size = New System.Drawing.Size(98, 20)
        Me.dtpDate.TabIndex = 1
        '
        'dtpTime
        '
        Me.dtpTime.CustomFormat = "HH:mm:ss"
        Me.dtpTime.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpTime.Location = New System.Drawing.Point(116, 12)
        Me.dtpTime.Name = "dtpTime"
        Me.dtpTime.Size = New System.Drawing.Size(90, 20)
        Me.dtpTime.TabIndex = 2
        '
        'butTrigger
        '
        Me.butTrigger.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.butTrigger.Location = New System.Drawing.Point(12, 415)
        Me.butTrigger.Name = "butTrigger"
        Me.butTrigger.Size = New System.Drawing.Size(135, 23)
        Me.butTrigger.TabIndex = 3
        Me.butTrigger.Text = "Simulate Trigger"
        Me.butTrigger.UseVisualStyleBackColor = True
        '
        'butReset
        '
        Me.butReset.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.butReset.Location = New System.Drawing.Point(153, 415)
        Me.butReset.Name = "butReset"
        Me.butReset.Size = New System.Drawing.Size(135, 23)
        Me.butReset.TabIndex = 4
        Me.butReset.Text = "Reset Timing"
        Me.butReset.UseVisualStyleBackColor = True
        '
        'frmTestSchedule
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.butReset)
        Me.Controls.Add(Me.butTrigger)
        Me.Controls.Add(Me.dtpTime)
        Me.Controls.Add(Me.dtpDate)
        Me.Controls.Add(Me.dgvSchedules)
        Me.Name = "frmTestSchedule"
        Me.Text = "Scheduling Tester"
        CType(Me.dgvSchedules, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents dgvSchedules As DataGridView
	Friend WithEvents dtpDate As DateTimePicker
	Friend WithEvents dtpTime As DateTimePicker
    Friend WithEvents butTrigger As Button
    Friend WithEvents butReset As Button
End Class
