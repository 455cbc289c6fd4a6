Namespace My
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
    Partial Class frmTestPlugins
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
            Me.lstPlugins = New System.Windows.Forms.ListView()
            Me.ColPluginName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
            Me.ColPluginVersion = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
            Me.Button1 = New System.Windows.Forms.Button()
            Me.Button2 = New System.Windows.Forms.Button()
            Me.Button3 = New System.Windows.Forms.Button()
            Me.Button4 = New System.Windows.Forms.Button()
            Me.Button5 = New System.Windows.Forms.Button()
            Me.SuspendLayout()
            '
            'lstPlugins
            '
            Me.lstPlugins.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColPluginName, Me.ColPluginVersion})
            Me.lstPlugins.ForeColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer))
            Me.lstPlugins.FullRowSelect = True
            Me.lstPlugins.Location = New System.Drawing.Point(13, 13)
            Me.lstPlugins.Name = "lstPlugins"
            Me.lstPlugins.Size = New System.Drawing.Size(395, 509)
            Me.lstPlugins.TabIndex = 0
            Me.lstPlugins.UseCompatibleStateImageBehavior = False
            Me.lstPlugins.View = System.Windows.Forms.View.Details
            '
            'ColPluginName
            '
            Me.ColPluginName.Text = "Name"
            Me.ColPluginName.Width = 225
            '
            'ColPluginVersion
            '
            Me.ColPluginVersion.Text = "Version"
            Me.ColPluginVersion.Width = 150
            '
            'Button1
            '
            Me.Button1.Location = New System.Drawing.Point(414, 12)
            Me.Button1.Name = "Button1"
            Me.Button1.Size = New System.Drawing.Size(90, 25)
            Me.Button1.TabIndex = 1
            Me.Button1.Text = "Button1"
            Me.Button1.UseVisualStyleBackColor = True
            '
            'Button2
            '
            Me.Button2.Location = New System.Drawing.Point(414, 42)
            Me.Button2.Name = "Button2"
            Me.Button2.Size = New System.Drawing.Size(90, 25)
            Me.Button2.TabIndex = 2
            Me.Button2.Text = "Button2"
            Me.Button2.UseVisualStyleBackColor = True
            '
            'Button3
            '
            Me.Button3.Location = New System.Drawing.Point(414, 73)
            Me.Button3.Name = "Button3"
            Me.Button3.Size = New System.Drawing.Size(90, 25)
            Me.Button3.TabIndex = 3
            Me.Button3.Text = "Button3"
            Me.Button3.UseVisualStyleBackColor = True
            '
            'Button4
            '
            Me.Button4.Location = New System.Drawing.Point(414, 104)
            Me.Button4.Name = "Button4"
            Me.Button4.Size = New System.Drawing.Size(90, 25)
            Me.Button4.TabIndex = 4
            Me.Button4.Text = "Button4"
            Me.Button4.UseVisualStyleBackColor = True
            '
            'Button5
            '
            Me.Button5.Location = New System.Drawing.Point(414, 492)
            Me.Button5.Name = "Button5"
            Me.Button5.Size = New System.Drawing.Size(90, 30)
            Me.Button5.TabIndex = 5
            Me.Button5.Text = "Close"
            Me.Button5.UseVisualStyleBackColor = True
            '
            'frmTestPlugins
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 20.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.ClientSize = New System.Drawing.Size(516, 535)
            Me.Controls.Add(Me.Button5)
            Me.Controls.Add(Me.Button4)
            Me.Controls.Add(Me.Button3)
            Me.Controls.Add(Me.Button2)
            Me.Controls.Add(Me.Button1)
            Me.Controls.Add(Me.lstPlugins)
            Me.Name = "frmTestPlugins"
            Me.Text = "..."
            Me.ResumeLayout(False)

        End Sub

        Friend WithEvents lstPlugins As ListView
        Friend WithEvents ColPluginName As ColumnHeader
        Friend WithEvents ColPluginVersion As ColumnHeader
        Friend WithEvents Button1 As Button
        Friend WithEvents Button2 As Button
        Friend WithEvents Button3 As Button
        Friend WithEvents Button4 As Button
        Friend WithEvents Button5 As Button
    End Class
End Namespace
