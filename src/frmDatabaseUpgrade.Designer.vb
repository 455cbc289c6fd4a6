<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmDatabaseUpgrade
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
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.pbProfile = New System.Windows.Forms.ProgressBar()
        Me.lblAction = New System.Windows.Forms.Label()
        Me.pbAction = New System.Windows.Forms.ProgressBar()
        Me.cbRecordSql = New System.Windows.Forms.CheckBox()
        Me.butStart = New System.Windows.Forms.Button()
        Me.butClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(12, 9)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(400, 18)
        Me.lblStatus.TabIndex = 0
        Me.lblStatus.Text = "Press Start to upgrade the databases of every profile."
        '
        'pbProfile
        '
        Me.pbProfile.Location = New System.Drawing.Point(12, 30)
        Me.pbProfile.Name = "pbProfile"
        Me.pbProfile.Size = New System.Drawing.Size(400, 20)
        Me.pbProfile.TabIndex = 1
        '
        'lblAction
        '
        Me.lblAction.Location = New System.Drawing.Point(12, 59)
        Me.lblAction.Name = "lblAction"
        Me.lblAction.Size = New System.Drawing.Size(400, 18)
        Me.lblAction.TabIndex = 2
        '
        'pbAction
        '
        Me.pbAction.Location = New System.Drawing.Point(12, 80)
        Me.pbAction.Name = "pbAction"
        Me.pbAction.Size = New System.Drawing.Size(400, 20)
        Me.pbAction.TabIndex = 3
        '
        'cbRecordSql
        '
        Me.cbRecordSql.AutoSize = True
        Me.cbRecordSql.Location = New System.Drawing.Point(12, 115)
        Me.cbRecordSql.Name = "cbRecordSql"
        Me.cbRecordSql.Size = New System.Drawing.Size(84, 17)
        Me.cbRecordSql.TabIndex = 4
        Me.cbRecordSql.Text = "Record SQL"
        Me.cbRecordSql.UseVisualStyleBackColor = True
        '
        'butStart
        '
        Me.butStart.Location = New System.Drawing.Point(256, 111)
        Me.butStart.Name = "butStart"
        Me.butStart.Size = New System.Drawing.Size(75, 23)
        Me.butStart.TabIndex = 5
        Me.butStart.Text = "&Start"
        Me.butStart.UseVisualStyleBackColor = True
        '
        'butClose
        '
        Me.butClose.Location = New System.Drawing.Point(337, 111)
        Me.butClose.Name = "butClose"
        Me.butClose.Size = New System.Drawing.Size(75, 23)
        Me.butClose.TabIndex = 6
        Me.butClose.Text = "&Close"
        Me.butClose.UseVisualStyleBackColor = True
        '
        'frmDatabaseUpgrade
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(424, 146)
        Me.Controls.Add(Me.butClose)
        Me.Controls.Add(Me.butStart)
        Me.Controls.Add(Me.cbRecordSql)
        Me.Controls.Add(Me.pbAction)
        Me.Controls.Add(Me.lblAction)
        Me.Controls.Add(Me.pbProfile)
        Me.Controls.Add(Me.lblStatus)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDatabaseUpgrade"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Database Upgrade"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents pbProfile As System.Windows.Forms.ProgressBar
    Friend WithEvents lblAction As System.Windows.Forms.Label
    Friend WithEvents pbAction As System.Windows.Forms.ProgressBar
    Friend WithEvents cbRecordSql As System.Windows.Forms.CheckBox
    Friend WithEvents butStart As System.Windows.Forms.Button
    Friend WithEvents butClose As System.Windows.Forms.Button
End Class
