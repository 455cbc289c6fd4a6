<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmEmailTest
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
        Me.lblRecipients = New System.Windows.Forms.Label()
        Me.txtRecipients = New System.Windows.Forms.TextBox()
        Me.lblResult = New System.Windows.Forms.Label()
        Me.butSend = New System.Windows.Forms.Button()
        Me.butClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblRecipients
        '
        Me.lblRecipients.AutoSize = True
        Me.lblRecipients.Location = New System.Drawing.Point(12, 15)
        Me.lblRecipients.Name = "lblRecipients"
        Me.lblRecipients.Size = New System.Drawing.Size(214, 13)
        Me.lblRecipients.TabIndex = 0
        Me.lblRecipients.Text = "Recipients (separate with "";"" or "",""):"
        '
        'txtRecipients
        '
        Me.txtRecipients.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtRecipients.Location = New System.Drawing.Point(12, 34)
        Me.txtRecipients.Name = "txtRecipients"
        Me.txtRecipients.Size = New System.Drawing.Size(420, 20)
        Me.txtRecipients.TabIndex = 1
        '
        'lblResult
        '
        Me.lblResult.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblResult.Location = New System.Drawing.Point(12, 62)
        Me.lblResult.Name = "lblResult"
        Me.lblResult.Size = New System.Drawing.Size(420, 70)
        Me.lblResult.TabIndex = 2
        '
        'butSend
        '
        Me.butSend.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butSend.Location = New System.Drawing.Point(276, 137)
        Me.butSend.Name = "butSend"
        Me.butSend.Size = New System.Drawing.Size(75, 23)
        Me.butSend.TabIndex = 3
        Me.butSend.Text = "&Send"
        Me.butSend.UseVisualStyleBackColor = True
        '
        'butClose
        '
        Me.butClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.butClose.Location = New System.Drawing.Point(357, 137)
        Me.butClose.Name = "butClose"
        Me.butClose.Size = New System.Drawing.Size(75, 23)
        Me.butClose.TabIndex = 4
        Me.butClose.Text = "&Close"
        Me.butClose.UseVisualStyleBackColor = True
        '
        'frmEmailTest
        '
        Me.AcceptButton = Me.butSend
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.butClose
        Me.ClientSize = New System.Drawing.Size(444, 172)
        Me.Controls.Add(Me.butClose)
        Me.Controls.Add(Me.butSend)
        Me.Controls.Add(Me.lblResult)
        Me.Controls.Add(Me.txtRecipients)
        Me.Controls.Add(Me.lblRecipients)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEmailTest"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Send Test Email"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblRecipients As Label
    Friend WithEvents txtRecipients As TextBox
    Friend WithEvents lblResult As Label
    Friend WithEvents butSend As Button
    Friend WithEvents butClose As Button
End Class
