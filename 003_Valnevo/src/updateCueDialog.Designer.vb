<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class updateCueDialog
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
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.radOverwriteCue = New System.Windows.Forms.RadioButton()
        Me.radAddToCue = New System.Windows.Forms.RadioButton()
        Me.radAddAsKeyframes = New System.Windows.Forms.RadioButton()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(104, 109)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        '
        'radOverwriteCue
        '
        Me.radOverwriteCue.AutoSize = True
        Me.radOverwriteCue.Location = New System.Drawing.Point(37, 70)
        Me.radOverwriteCue.Name = "radOverwriteCue"
        Me.radOverwriteCue.Size = New System.Drawing.Size(137, 17)
        Me.radOverwriteCue.TabIndex = 1
        Me.radOverwriteCue.Text = "Overwrite Selected Cue"
        Me.radOverwriteCue.UseVisualStyleBackColor = True
        '
        'radAddToCue
        '
        Me.radAddToCue.AutoSize = True
        Me.radAddToCue.Checked = True
        Me.radAddToCue.Location = New System.Drawing.Point(37, 30)
        Me.radAddToCue.Name = "radAddToCue"
        Me.radAddToCue.Size = New System.Drawing.Size(127, 17)
        Me.radAddToCue.TabIndex = 2
        Me.radAddToCue.Text = "Add To Selected Cue"
        Me.radAddToCue.UseVisualStyleBackColor = True
        '
        'radAddAsKeyframes
        '
        Me.radAddAsKeyframes.AutoSize = True
        Me.radAddAsKeyframes.Location = New System.Drawing.Point(37, 50)
        Me.radAddAsKeyframes.Name = "radAddAsKeyframes"
        Me.radAddAsKeyframes.Size = New System.Drawing.Size(111, 17)
        Me.radAddAsKeyframes.TabIndex = 3
        Me.radAddAsKeyframes.Text = "Add As Keyframes"
        Me.radAddAsKeyframes.UseVisualStyleBackColor = True
        '
        'updateCueDialog
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(262, 150)
        Me.Controls.Add(Me.radAddAsKeyframes)
        Me.Controls.Add(Me.radAddToCue)
        Me.Controls.Add(Me.radOverwriteCue)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "updateCueDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Update Cue"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents radOverwriteCue As System.Windows.Forms.RadioButton
    Friend WithEvents radAddToCue As System.Windows.Forms.RadioButton
    Friend WithEvents radAddAsKeyframes As System.Windows.Forms.RadioButton

End Class
