<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ScheduledTaskList
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.lbTasks = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'lbTasks
        '
        Me.lbTasks.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbTasks.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.lbTasks.FormattingEnabled = True
        Me.lbTasks.IntegralHeight = False
        Me.lbTasks.Location = New System.Drawing.Point(0, 0)
        Me.lbTasks.Name = "lbTasks"
        Me.lbTasks.Size = New System.Drawing.Size(601, 377)
        Me.lbTasks.TabIndex = 0
        '
        'ScheduledTaskList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lbTasks)
        Me.Name = "ScheduledTaskList"
        Me.Size = New System.Drawing.Size(601, 377)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents lbTasks As System.Windows.Forms.ListBox

End Class
