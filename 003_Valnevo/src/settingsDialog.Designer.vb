<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class settingsDialog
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
        Me.tabs = New System.Windows.Forms.TabControl()
        Me.tabDMX = New System.Windows.Forms.TabPage()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblESPnetUniverse = New System.Windows.Forms.Label()
        Me.numESPUniverse = New System.Windows.Forms.NumericUpDown()
        Me.chkESPNet = New System.Windows.Forms.CheckBox()
        Me.lblArtnetUniverse = New System.Windows.Forms.Label()
        Me.numUniverse = New System.Windows.Forms.NumericUpDown()
        Me.lblDMX = New System.Windows.Forms.Label()
        Me.cmbDMX = New System.Windows.Forms.ComboBox()
        Me.chkArtnet = New System.Windows.Forms.CheckBox()
        Me.lvUniverses = New System.Windows.Forms.ListView()
        Me.colUniverse = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colDMX = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colArtNet = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.tabSettings = New System.Windows.Forms.TabPage()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.numESPnetIP4 = New System.Windows.Forms.NumericUpDown()
        Me.numESPnetIP3 = New System.Windows.Forms.NumericUpDown()
        Me.numESPnetIP2 = New System.Windows.Forms.NumericUpDown()
        Me.numESPnetIP1 = New System.Windows.Forms.NumericUpDown()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.numArtnetIP4 = New System.Windows.Forms.NumericUpDown()
        Me.numArtnetIP3 = New System.Windows.Forms.NumericUpDown()
        Me.numArtnetIP2 = New System.Windows.Forms.NumericUpDown()
        Me.numArtnetIP1 = New System.Windows.Forms.NumericUpDown()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.cmbAudioIn = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.chkAudioIn = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.numCueLength = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.numCueFade = New System.Windows.Forms.NumericUpDown()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkMTCOut = New System.Windows.Forms.CheckBox()
        Me.chkMSCIn = New System.Windows.Forms.CheckBox()
        Me.numMSCDevice = New System.Windows.Forms.NumericUpDown()
        Me.chkMSCOut = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cmbMidiIn = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmbMidiOut = New System.Windows.Forms.ComboBox()
        Me.tabPreferences = New System.Windows.Forms.TabPage()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.chkListPreferences = New System.Windows.Forms.CheckedListBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.tabs.SuspendLayout()
        Me.tabDMX.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.numESPUniverse, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numUniverse, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabSettings.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        CType(Me.numESPnetIP4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numESPnetIP3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numESPnetIP2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numESPnetIP1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numArtnetIP4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numArtnetIP3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numArtnetIP2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numArtnetIP1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.numCueLength, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numCueFade, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        CType(Me.numMSCDevice, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabPreferences.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(286, 397)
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
        'tabs
        '
        Me.tabs.Controls.Add(Me.tabDMX)
        Me.tabs.Controls.Add(Me.tabSettings)
        Me.tabs.Controls.Add(Me.tabPreferences)
        Me.tabs.Dock = System.Windows.Forms.DockStyle.Top
        Me.tabs.Location = New System.Drawing.Point(0, 0)
        Me.tabs.Name = "tabs"
        Me.tabs.SelectedIndex = 0
        Me.tabs.Size = New System.Drawing.Size(444, 391)
        Me.tabs.TabIndex = 1
        '
        'tabDMX
        '
        Me.tabDMX.Controls.Add(Me.btnDelete)
        Me.tabDMX.Controls.Add(Me.btnAdd)
        Me.tabDMX.Controls.Add(Me.Panel1)
        Me.tabDMX.Controls.Add(Me.lvUniverses)
        Me.tabDMX.Location = New System.Drawing.Point(4, 22)
        Me.tabDMX.Name = "tabDMX"
        Me.tabDMX.Padding = New System.Windows.Forms.Padding(3)
        Me.tabDMX.Size = New System.Drawing.Size(436, 365)
        Me.tabDMX.TabIndex = 0
        Me.tabDMX.Text = "DMX"
        Me.tabDMX.UseVisualStyleBackColor = True
        '
        'btnDelete
        '
        Me.btnDelete.Location = New System.Drawing.Point(363, 272)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(55, 23)
        Me.btnDelete.TabIndex = 7
        Me.btnDelete.Text = "Remove"
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnAdd
        '
        Me.btnAdd.Location = New System.Drawing.Point(297, 272)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(60, 23)
        Me.btnAdd.TabIndex = 6
        Me.btnAdd.Text = "Add"
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.lblESPnetUniverse)
        Me.Panel1.Controls.Add(Me.numESPUniverse)
        Me.Panel1.Controls.Add(Me.chkESPNet)
        Me.Panel1.Controls.Add(Me.lblArtnetUniverse)
        Me.Panel1.Controls.Add(Me.numUniverse)
        Me.Panel1.Controls.Add(Me.lblDMX)
        Me.Panel1.Controls.Add(Me.cmbDMX)
        Me.Panel1.Controls.Add(Me.chkArtnet)
        Me.Panel1.Location = New System.Drawing.Point(287, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(137, 263)
        Me.Panel1.TabIndex = 1
        '
        'lblESPnetUniverse
        '
        Me.lblESPnetUniverse.AutoSize = True
        Me.lblESPnetUniverse.Location = New System.Drawing.Point(7, 185)
        Me.lblESPnetUniverse.Name = "lblESPnetUniverse"
        Me.lblESPnetUniverse.Size = New System.Drawing.Size(93, 13)
        Me.lblESPnetUniverse.TabIndex = 8
        Me.lblESPnetUniverse.Text = "ESP Net Universe"
        '
        'numESPUniverse
        '
        Me.numESPUniverse.Location = New System.Drawing.Point(6, 204)
        Me.numESPUniverse.Maximum = New Decimal(New Integer() {256, 0, 0, 0})
        Me.numESPUniverse.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numESPUniverse.Name = "numESPUniverse"
        Me.numESPUniverse.Size = New System.Drawing.Size(120, 20)
        Me.numESPUniverse.TabIndex = 7
        Me.numESPUniverse.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'chkESPNet
        '
        Me.chkESPNet.AutoSize = True
        Me.chkESPNet.Location = New System.Drawing.Point(6, 157)
        Me.chkESPNet.Name = "chkESPNet"
        Me.chkESPNet.Size = New System.Drawing.Size(89, 17)
        Me.chkESPNet.TabIndex = 6
        Me.chkESPNet.Text = "Use ESP Net"
        Me.chkESPNet.UseVisualStyleBackColor = True
        '
        'lblArtnetUniverse
        '
        Me.lblArtnetUniverse.AutoSize = True
        Me.lblArtnetUniverse.Location = New System.Drawing.Point(7, 98)
        Me.lblArtnetUniverse.Name = "lblArtnetUniverse"
        Me.lblArtnetUniverse.Size = New System.Drawing.Size(80, 13)
        Me.lblArtnetUniverse.TabIndex = 5
        Me.lblArtnetUniverse.Text = "Artnet Universe"
        '
        'numUniverse
        '
        Me.numUniverse.Location = New System.Drawing.Point(6, 117)
        Me.numUniverse.Maximum = New Decimal(New Integer() {32768, 0, 0, 0})
        Me.numUniverse.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numUniverse.Name = "numUniverse"
        Me.numUniverse.Size = New System.Drawing.Size(120, 20)
        Me.numUniverse.TabIndex = 4
        Me.numUniverse.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblDMX
        '
        Me.lblDMX.AutoSize = True
        Me.lblDMX.Location = New System.Drawing.Point(3, 9)
        Me.lblDMX.Name = "lblDMX"
        Me.lblDMX.Size = New System.Drawing.Size(66, 13)
        Me.lblDMX.TabIndex = 3
        Me.lblDMX.Text = "DMX Output"
        '
        'cmbDMX
        '
        Me.cmbDMX.FormattingEnabled = True
        Me.cmbDMX.Items.AddRange(New Object() {"None", "Open DMX USB", "DMX USB Pro"})
        Me.cmbDMX.Location = New System.Drawing.Point(6, 31)
        Me.cmbDMX.Name = "cmbDMX"
        Me.cmbDMX.Size = New System.Drawing.Size(121, 21)
        Me.cmbDMX.TabIndex = 2
        '
        'chkArtnet
        '
        Me.chkArtnet.AutoSize = True
        Me.chkArtnet.Location = New System.Drawing.Point(6, 70)
        Me.chkArtnet.Name = "chkArtnet"
        Me.chkArtnet.Size = New System.Drawing.Size(76, 17)
        Me.chkArtnet.TabIndex = 1
        Me.chkArtnet.Text = "Use Artnet"
        Me.chkArtnet.UseVisualStyleBackColor = True
        '
        'lvUniverses
        '
        Me.lvUniverses.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colUniverse, Me.colDMX, Me.colArtNet})
        Me.lvUniverses.Dock = System.Windows.Forms.DockStyle.Left
        Me.lvUniverses.FullRowSelect = True
        Me.lvUniverses.Location = New System.Drawing.Point(3, 3)
        Me.lvUniverses.Name = "lvUniverses"
        Me.lvUniverses.Size = New System.Drawing.Size(278, 359)
        Me.lvUniverses.TabIndex = 0
        Me.lvUniverses.UseCompatibleStateImageBehavior = False
        Me.lvUniverses.View = System.Windows.Forms.View.Details
        '
        'colUniverse
        '
        Me.colUniverse.Text = "Universe"
        Me.colUniverse.Width = 56
        '
        'colDMX
        '
        Me.colDMX.Text = "DMX Out"
        Me.colDMX.Width = 139
        '
        'colArtNet
        '
        Me.colArtNet.Text = "Art-Net"
        Me.colArtNet.Width = 53
        '
        'tabSettings
        '
        Me.tabSettings.Controls.Add(Me.GroupBox5)
        Me.tabSettings.Controls.Add(Me.GroupBox3)
        Me.tabSettings.Controls.Add(Me.GroupBox2)
        Me.tabSettings.Controls.Add(Me.GroupBox1)
        Me.tabSettings.Location = New System.Drawing.Point(4, 22)
        Me.tabSettings.Name = "tabSettings"
        Me.tabSettings.Padding = New System.Windows.Forms.Padding(3)
        Me.tabSettings.Size = New System.Drawing.Size(436, 365)
        Me.tabSettings.TabIndex = 1
        Me.tabSettings.Text = "Settings"
        Me.tabSettings.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.Label9)
        Me.GroupBox5.Controls.Add(Me.numESPnetIP4)
        Me.GroupBox5.Controls.Add(Me.numESPnetIP3)
        Me.GroupBox5.Controls.Add(Me.numESPnetIP2)
        Me.GroupBox5.Controls.Add(Me.numESPnetIP1)
        Me.GroupBox5.Controls.Add(Me.Label8)
        Me.GroupBox5.Controls.Add(Me.numArtnetIP4)
        Me.GroupBox5.Controls.Add(Me.numArtnetIP3)
        Me.GroupBox5.Controls.Add(Me.numArtnetIP2)
        Me.GroupBox5.Controls.Add(Me.numArtnetIP1)
        Me.GroupBox5.Controls.Add(Me.Label7)
        Me.GroupBox5.Location = New System.Drawing.Point(8, 280)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(417, 79)
        Me.GroupBox5.TabIndex = 19
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Network"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(14, 63)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(128, 13)
        Me.Label9.TabIndex = 23
        Me.Label9.Text = "Default: 255.255.255.255"
        '
        'numESPnetIP4
        '
        Me.numESPnetIP4.Location = New System.Drawing.Point(352, 36)
        Me.numESPnetIP4.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.numESPnetIP4.Name = "numESPnetIP4"
        Me.numESPnetIP4.Size = New System.Drawing.Size(40, 20)
        Me.numESPnetIP4.TabIndex = 22
        Me.numESPnetIP4.Value = New Decimal(New Integer() {255, 0, 0, 0})
        '
        'numESPnetIP3
        '
        Me.numESPnetIP3.Location = New System.Drawing.Point(309, 36)
        Me.numESPnetIP3.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.numESPnetIP3.Name = "numESPnetIP3"
        Me.numESPnetIP3.Size = New System.Drawing.Size(40, 20)
        Me.numESPnetIP3.TabIndex = 21
        Me.numESPnetIP3.Value = New Decimal(New Integer() {255, 0, 0, 0})
        '
        'numESPnetIP2
        '
        Me.numESPnetIP2.Location = New System.Drawing.Point(265, 36)
        Me.numESPnetIP2.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.numESPnetIP2.Name = "numESPnetIP2"
        Me.numESPnetIP2.Size = New System.Drawing.Size(40, 20)
        Me.numESPnetIP2.TabIndex = 20
        Me.numESPnetIP2.Value = New Decimal(New Integer() {255, 0, 0, 0})
        '
        'numESPnetIP1
        '
        Me.numESPnetIP1.Location = New System.Drawing.Point(222, 36)
        Me.numESPnetIP1.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.numESPnetIP1.Name = "numESPnetIP1"
        Me.numESPnetIP1.Size = New System.Drawing.Size(40, 20)
        Me.numESPnetIP1.TabIndex = 19
        Me.numESPnetIP1.Value = New Decimal(New Integer() {255, 0, 0, 0})
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(219, 16)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(138, 13)
        Me.Label8.TabIndex = 18
        Me.Label8.Text = "ESPnet Broadcast Address:"
        '
        'numArtnetIP4
        '
        Me.numArtnetIP4.Location = New System.Drawing.Point(147, 36)
        Me.numArtnetIP4.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.numArtnetIP4.Name = "numArtnetIP4"
        Me.numArtnetIP4.Size = New System.Drawing.Size(40, 20)
        Me.numArtnetIP4.TabIndex = 17
        Me.numArtnetIP4.Value = New Decimal(New Integer() {255, 0, 0, 0})
        '
        'numArtnetIP3
        '
        Me.numArtnetIP3.Location = New System.Drawing.Point(104, 36)
        Me.numArtnetIP3.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.numArtnetIP3.Name = "numArtnetIP3"
        Me.numArtnetIP3.Size = New System.Drawing.Size(40, 20)
        Me.numArtnetIP3.TabIndex = 16
        Me.numArtnetIP3.Value = New Decimal(New Integer() {255, 0, 0, 0})
        '
        'numArtnetIP2
        '
        Me.numArtnetIP2.Location = New System.Drawing.Point(60, 36)
        Me.numArtnetIP2.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.numArtnetIP2.Name = "numArtnetIP2"
        Me.numArtnetIP2.Size = New System.Drawing.Size(40, 20)
        Me.numArtnetIP2.TabIndex = 15
        Me.numArtnetIP2.Value = New Decimal(New Integer() {255, 0, 0, 0})
        '
        'numArtnetIP1
        '
        Me.numArtnetIP1.Location = New System.Drawing.Point(17, 36)
        Me.numArtnetIP1.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.numArtnetIP1.Name = "numArtnetIP1"
        Me.numArtnetIP1.Size = New System.Drawing.Size(40, 20)
        Me.numArtnetIP1.TabIndex = 14
        Me.numArtnetIP1.Value = New Decimal(New Integer() {255, 0, 0, 0})
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(14, 16)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(130, 13)
        Me.Label7.TabIndex = 13
        Me.Label7.Text = "Artnet Broadcast Address:"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.cmbAudioIn)
        Me.GroupBox3.Controls.Add(Me.Label6)
        Me.GroupBox3.Controls.Add(Me.chkAudioIn)
        Me.GroupBox3.Location = New System.Drawing.Point(8, 203)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(417, 71)
        Me.GroupBox3.TabIndex = 18
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Audio"
        '
        'cmbAudioIn
        '
        Me.cmbAudioIn.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAudioIn.FormattingEnabled = True
        Me.cmbAudioIn.Location = New System.Drawing.Point(79, 39)
        Me.cmbAudioIn.Name = "cmbAudioIn"
        Me.cmbAudioIn.Size = New System.Drawing.Size(121, 21)
        Me.cmbAudioIn.TabIndex = 12
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(14, 42)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(49, 13)
        Me.Label6.TabIndex = 13
        Me.Label6.Text = "Audio In:"
        '
        'chkAudioIn
        '
        Me.chkAudioIn.AutoSize = True
        Me.chkAudioIn.Location = New System.Drawing.Point(17, 19)
        Me.chkAudioIn.Name = "chkAudioIn"
        Me.chkAudioIn.Size = New System.Drawing.Size(102, 17)
        Me.chkAudioIn.TabIndex = 0
        Me.chkAudioIn.Text = "Use Audio Input"
        Me.chkAudioIn.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.numCueLength)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.numCueFade)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 6)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(417, 78)
        Me.GroupBox2.TabIndex = 17
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Timing"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(19, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(102, 13)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Default Cue Length:"
        '
        'numCueLength
        '
        Me.numCueLength.DecimalPlaces = 1
        Me.numCueLength.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.numCueLength.Location = New System.Drawing.Point(124, 17)
        Me.numCueLength.Name = "numCueLength"
        Me.numCueLength.Size = New System.Drawing.Size(72, 20)
        Me.numCueLength.TabIndex = 4
        Me.numCueLength.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(19, 45)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(93, 13)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Default Cue Fade:"
        '
        'numCueFade
        '
        Me.numCueFade.DecimalPlaces = 1
        Me.numCueFade.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.numCueFade.Location = New System.Drawing.Point(124, 43)
        Me.numCueFade.Name = "numCueFade"
        Me.numCueFade.Size = New System.Drawing.Size(72, 20)
        Me.numCueFade.TabIndex = 6
        Me.numCueFade.Value = New Decimal(New Integer() {15, 0, 0, 65536})
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkMTCOut)
        Me.GroupBox1.Controls.Add(Me.chkMSCIn)
        Me.GroupBox1.Controls.Add(Me.numMSCDevice)
        Me.GroupBox1.Controls.Add(Me.chkMSCOut)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.cmbMidiIn)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.cmbMidiOut)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 88)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(417, 109)
        Me.GroupBox1.TabIndex = 16
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Midi Show Control"
        '
        'chkMTCOut
        '
        Me.chkMTCOut.AutoSize = True
        Me.chkMTCOut.Location = New System.Drawing.Point(218, 79)
        Me.chkMTCOut.Name = "chkMTCOut"
        Me.chkMTCOut.Size = New System.Drawing.Size(119, 17)
        Me.chkMTCOut.TabIndex = 17
        Me.chkMTCOut.Text = "Midi Time Code Out"
        Me.chkMTCOut.UseVisualStyleBackColor = True
        '
        'chkMSCIn
        '
        Me.chkMSCIn.AutoSize = True
        Me.chkMSCIn.Location = New System.Drawing.Point(17, 19)
        Me.chkMSCIn.Name = "chkMSCIn"
        Me.chkMSCIn.Size = New System.Drawing.Size(123, 17)
        Me.chkMSCIn.TabIndex = 8
        Me.chkMSCIn.Text = "Midi Show Control In"
        Me.chkMSCIn.UseVisualStyleBackColor = True
        '
        'numMSCDevice
        '
        Me.numMSCDevice.Location = New System.Drawing.Point(75, 77)
        Me.numMSCDevice.Maximum = New Decimal(New Integer() {126, 0, 0, 0})
        Me.numMSCDevice.Name = "numMSCDevice"
        Me.numMSCDevice.Size = New System.Drawing.Size(67, 20)
        Me.numMSCDevice.TabIndex = 15
        '
        'chkMSCOut
        '
        Me.chkMSCOut.AutoSize = True
        Me.chkMSCOut.Location = New System.Drawing.Point(218, 19)
        Me.chkMSCOut.Name = "chkMSCOut"
        Me.chkMSCOut.Size = New System.Drawing.Size(131, 17)
        Me.chkMSCOut.TabIndex = 9
        Me.chkMSCOut.Text = "Midi Show Control Out"
        Me.chkMSCOut.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(14, 79)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(58, 13)
        Me.Label5.TabIndex = 14
        Me.Label5.Text = "Device ID:"
        '
        'cmbMidiIn
        '
        Me.cmbMidiIn.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMidiIn.FormattingEnabled = True
        Me.cmbMidiIn.Location = New System.Drawing.Point(80, 42)
        Me.cmbMidiIn.Name = "cmbMidiIn"
        Me.cmbMidiIn.Size = New System.Drawing.Size(121, 21)
        Me.cmbMidiIn.TabIndex = 10
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(212, 45)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(71, 13)
        Me.Label4.TabIndex = 13
        Me.Label4.Text = "Midi Port Out:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(15, 45)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(63, 13)
        Me.Label3.TabIndex = 11
        Me.Label3.Text = "Midi Port In:"
        '
        'cmbMidiOut
        '
        Me.cmbMidiOut.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMidiOut.FormattingEnabled = True
        Me.cmbMidiOut.Location = New System.Drawing.Point(285, 42)
        Me.cmbMidiOut.Name = "cmbMidiOut"
        Me.cmbMidiOut.Size = New System.Drawing.Size(121, 21)
        Me.cmbMidiOut.TabIndex = 12
        '
        'tabPreferences
        '
        Me.tabPreferences.Controls.Add(Me.GroupBox4)
        Me.tabPreferences.Location = New System.Drawing.Point(4, 22)
        Me.tabPreferences.Name = "tabPreferences"
        Me.tabPreferences.Size = New System.Drawing.Size(436, 365)
        Me.tabPreferences.TabIndex = 2
        Me.tabPreferences.Text = "Preferences"
        Me.tabPreferences.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.chkListPreferences)
        Me.GroupBox4.Location = New System.Drawing.Point(8, 9)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(420, 353)
        Me.GroupBox4.TabIndex = 1
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "User Preferences"
        '
        'chkListPreferences
        '
        Me.chkListPreferences.FormattingEnabled = True
        Me.chkListPreferences.Items.AddRange(New Object() {"Confirm cue nesting", "Simplify interface", "Do not notify about asset updates"})
        Me.chkListPreferences.Location = New System.Drawing.Point(6, 19)
        Me.chkListPreferences.Name = "chkListPreferences"
        Me.chkListPreferences.Size = New System.Drawing.Size(401, 319)
        Me.chkListPreferences.TabIndex = 0
        '
        'settingsDialog
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(444, 438)
        Me.Controls.Add(Me.tabs)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "settingsDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Settings"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.tabs.ResumeLayout(False)
        Me.tabDMX.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.numESPUniverse, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numUniverse, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabSettings.ResumeLayout(False)
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        CType(Me.numESPnetIP4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numESPnetIP3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numESPnetIP2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numESPnetIP1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numArtnetIP4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numArtnetIP3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numArtnetIP2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numArtnetIP1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.numCueLength, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numCueFade, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.numMSCDevice, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabPreferences.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents tabs As System.Windows.Forms.TabControl
    Friend WithEvents tabDMX As System.Windows.Forms.TabPage
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lblDMX As System.Windows.Forms.Label
    Friend WithEvents cmbDMX As System.Windows.Forms.ComboBox
    Friend WithEvents chkArtnet As System.Windows.Forms.CheckBox
    Friend WithEvents lvUniverses As System.Windows.Forms.ListView
    Friend WithEvents colUniverse As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDMX As System.Windows.Forms.ColumnHeader
    Friend WithEvents colArtNet As System.Windows.Forms.ColumnHeader
    Friend WithEvents tabSettings As System.Windows.Forms.TabPage
    Friend WithEvents lblArtnetUniverse As System.Windows.Forms.Label
    Friend WithEvents numUniverse As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents numCueFade As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents numCueLength As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkAudioIn As System.Windows.Forms.CheckBox
    Friend WithEvents numMSCDevice As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmbMidiOut As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmbMidiIn As System.Windows.Forms.ComboBox
    Friend WithEvents chkMSCOut As System.Windows.Forms.CheckBox
    Friend WithEvents chkMSCIn As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbAudioIn As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents tabPreferences As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents chkListPreferences As System.Windows.Forms.CheckedListBox
    Friend WithEvents lblESPnetUniverse As System.Windows.Forms.Label
    Friend WithEvents numESPUniverse As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkESPNet As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents numESPnetIP4 As System.Windows.Forms.NumericUpDown
    Friend WithEvents numESPnetIP3 As System.Windows.Forms.NumericUpDown
    Friend WithEvents numESPnetIP2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents numESPnetIP1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents numArtnetIP4 As System.Windows.Forms.NumericUpDown
    Friend WithEvents numArtnetIP3 As System.Windows.Forms.NumericUpDown
    Friend WithEvents numArtnetIP2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents numArtnetIP1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents chkMTCOut As System.Windows.Forms.CheckBox

End Class
