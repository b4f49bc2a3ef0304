<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fixtureDialog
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbManufacturer = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmbModel = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cmbProfile = New System.Windows.Forms.ComboBox()
        Me.btnNewProfile = New System.Windows.Forms.Button()
        Me.btnEditProfile = New System.Windows.Forms.Button()
        Me.lblChannels = New System.Windows.Forms.Label()
        Me.radPatched = New System.Windows.Forms.RadioButton()
        Me.radUnpatched = New System.Windows.Forms.RadioButton()
        Me.lstAddresses = New System.Windows.Forms.ListBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.numUniverse = New System.Windows.Forms.NumericUpDown()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.numAddress = New System.Windows.Forms.NumericUpDown()
        Me.btnAddAddress = New System.Windows.Forms.Button()
        Me.btnRemoveAddress = New System.Windows.Forms.Button()
        Me.chkInvertPan = New System.Windows.Forms.CheckBox()
        Me.chkInvertTilt = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.numUniverse, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numAddress, System.ComponentModel.ISupportInitialize).BeginInit()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(222, 370)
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
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(72, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Fixture Name:"
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(15, 25)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(350, 20)
        Me.txtName.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 54)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(73, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Manufacturer:"
        '
        'cmbManufacturer
        '
        Me.cmbManufacturer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbManufacturer.FormattingEnabled = True
        Me.cmbManufacturer.Location = New System.Drawing.Point(15, 70)
        Me.cmbManufacturer.Name = "cmbManufacturer"
        Me.cmbManufacturer.Size = New System.Drawing.Size(350, 21)
        Me.cmbManufacturer.TabIndex = 4
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 97)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(39, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Model:"
        '
        'cmbModel
        '
        Me.cmbModel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbModel.FormattingEnabled = True
        Me.cmbModel.Location = New System.Drawing.Point(15, 113)
        Me.cmbModel.Name = "cmbModel"
        Me.cmbModel.Size = New System.Drawing.Size(350, 21)
        Me.cmbModel.TabIndex = 6
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 140)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(39, 13)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Profile:"
        '
        'cmbProfile
        '
        Me.cmbProfile.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbProfile.FormattingEnabled = True
        Me.cmbProfile.Location = New System.Drawing.Point(15, 156)
        Me.cmbProfile.Name = "cmbProfile"
        Me.cmbProfile.Size = New System.Drawing.Size(350, 21)
        Me.cmbProfile.TabIndex = 8
        '
        'btnNewProfile
        '
        Me.btnNewProfile.Location = New System.Drawing.Point(15, 183)
        Me.btnNewProfile.Name = "btnNewProfile"
        Me.btnNewProfile.Size = New System.Drawing.Size(90, 23)
        Me.btnNewProfile.TabIndex = 9
        Me.btnNewProfile.Text = "New Profile"
        Me.btnNewProfile.UseVisualStyleBackColor = True
        '
        'btnEditProfile
        '
        Me.btnEditProfile.Enabled = False
        Me.btnEditProfile.Location = New System.Drawing.Point(111, 183)
        Me.btnEditProfile.Name = "btnEditProfile"
        Me.btnEditProfile.Size = New System.Drawing.Size(90, 23)
        Me.btnEditProfile.TabIndex = 10
        Me.btnEditProfile.Text = "Edit Profile"
        Me.btnEditProfile.UseVisualStyleBackColor = True
        '
        'lblChannels
        '
        Me.lblChannels.AutoSize = True
        Me.lblChannels.Location = New System.Drawing.Point(220, 188)
        Me.lblChannels.Name = "lblChannels"
        Me.lblChannels.Size = New System.Drawing.Size(63, 13)
        Me.lblChannels.TabIndex = 11
        Me.lblChannels.Text = "Channels: 0"
        '
        'radPatched
        '
        Me.radPatched.AutoSize = True
        Me.radPatched.Checked = True
        Me.radPatched.Location = New System.Drawing.Point(15, 220)
        Me.radPatched.Name = "radPatched"
        Me.radPatched.Size = New System.Drawing.Size(65, 17)
        Me.radPatched.TabIndex = 12
        Me.radPatched.TabStop = True
        Me.radPatched.Text = "Patched"
        Me.radPatched.UseVisualStyleBackColor = True
        '
        'radUnpatched
        '
        Me.radUnpatched.AutoSize = True
        Me.radUnpatched.Location = New System.Drawing.Point(100, 220)
        Me.radUnpatched.Name = "radUnpatched"
        Me.radUnpatched.Size = New System.Drawing.Size(78, 17)
        Me.radUnpatched.TabIndex = 13
        Me.radUnpatched.Text = "Unpatched"
        Me.radUnpatched.UseVisualStyleBackColor = True
        '
        'lstAddresses
        '
        Me.lstAddresses.FormattingEnabled = True
        Me.lstAddresses.Location = New System.Drawing.Point(15, 245)
        Me.lstAddresses.Name = "lstAddresses"
        Me.lstAddresses.Size = New System.Drawing.Size(220, 82)
        Me.lstAddresses.TabIndex = 14
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(242, 245)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(52, 13)
        Me.Label5.TabIndex = 15
        Me.Label5.Text = "Universe:"
        '
        'numUniverse
        '
        Me.numUniverse.Location = New System.Drawing.Point(245, 261)
        Me.numUniverse.Maximum = New Decimal(New Integer() {32768, 0, 0, 0})
        Me.numUniverse.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numUniverse.Name = "numUniverse"
        Me.numUniverse.Size = New System.Drawing.Size(57, 20)
        Me.numUniverse.TabIndex = 16
        Me.numUniverse.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(305, 245)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(48, 13)
        Me.Label6.TabIndex = 17
        Me.Label6.Text = "Address:"
        '
        'numAddress
        '
        Me.numAddress.Location = New System.Drawing.Point(308, 261)
        Me.numAddress.Maximum = New Decimal(New Integer() {512, 0, 0, 0})
        Me.numAddress.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numAddress.Name = "numAddress"
        Me.numAddress.Size = New System.Drawing.Size(57, 20)
        Me.numAddress.TabIndex = 18
        Me.numAddress.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'btnAddAddress
        '
        Me.btnAddAddress.Location = New System.Drawing.Point(245, 291)
        Me.btnAddAddress.Name = "btnAddAddress"
        Me.btnAddAddress.Size = New System.Drawing.Size(57, 23)
        Me.btnAddAddress.TabIndex = 19
        Me.btnAddAddress.Text = "New"
        Me.btnAddAddress.UseVisualStyleBackColor = True
        '
        'btnRemoveAddress
        '
        Me.btnRemoveAddress.Location = New System.Drawing.Point(308, 291)
        Me.btnRemoveAddress.Name = "btnRemoveAddress"
        Me.btnRemoveAddress.Size = New System.Drawing.Size(57, 23)
        Me.btnRemoveAddress.TabIndex = 20
        Me.btnRemoveAddress.Text = "Remove"
        Me.btnRemoveAddress.UseVisualStyleBackColor = True
        '
        'chkInvertPan
        '
        Me.chkInvertPan.AutoSize = True
        Me.chkInvertPan.Location = New System.Drawing.Point(15, 340)
        Me.chkInvertPan.Name = "chkInvertPan"
        Me.chkInvertPan.Size = New System.Drawing.Size(76, 17)
        Me.chkInvertPan.TabIndex = 21
        Me.chkInvertPan.Text = "Invert Pan"
        Me.chkInvertPan.UseVisualStyleBackColor = True
        '
        'chkInvertTilt
        '
        Me.chkInvertTilt.AutoSize = True
        Me.chkInvertTilt.Location = New System.Drawing.Point(100, 340)
        Me.chkInvertTilt.Name = "chkInvertTilt"
        Me.chkInvertTilt.Size = New System.Drawing.Size(72, 17)
        Me.chkInvertTilt.TabIndex = 22
        Me.chkInvertTilt.Text = "Invert Tilt"
        Me.chkInvertTilt.UseVisualStyleBackColor = True
        '
        'fixtureDialog
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(380, 411)
        Me.Controls.Add(Me.chkInvertTilt)
        Me.Controls.Add(Me.chkInvertPan)
        Me.Controls.Add(Me.btnRemoveAddress)
        Me.Controls.Add(Me.btnAddAddress)
        Me.Controls.Add(Me.numAddress)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.numUniverse)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.lstAddresses)
        Me.Controls.Add(Me.radUnpatched)
        Me.Controls.Add(Me.radPatched)
        Me.Controls.Add(Me.lblChannels)
        Me.Controls.Add(Me.btnEditProfile)
        Me.Controls.Add(Me.btnNewProfile)
        Me.Controls.Add(Me.cmbProfile)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.cmbModel)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cmbManufacturer)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "fixtureDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Fixture"
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.numUniverse, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numAddress, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbManufacturer As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmbModel As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmbProfile As System.Windows.Forms.ComboBox
    Friend WithEvents btnNewProfile As System.Windows.Forms.Button
    Friend WithEvents btnEditProfile As System.Windows.Forms.Button
    Friend WithEvents lblChannels As System.Windows.Forms.Label
    Friend WithEvents radPatched As System.Windows.Forms.RadioButton
    Friend WithEvents radUnpatched As System.Windows.Forms.RadioButton
    Friend WithEvents lstAddresses As System.Windows.Forms.ListBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents numUniverse As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents numAddress As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnAddAddress As System.Windows.Forms.Button
    Friend WithEvents btnRemoveAddress As System.Windows.Forms.Button
    Friend WithEvents chkInvertPan As System.Windows.Forms.CheckBox
    Friend WithEvents chkInvertTilt As System.Windows.Forms.CheckBox

End Class
