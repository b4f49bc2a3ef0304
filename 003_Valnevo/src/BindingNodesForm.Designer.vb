<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BindingNodesForm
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
        Me.components = New System.ComponentModel.Container()
        Me.AddMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.InputsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.KeyboardOutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ValueToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Value8BitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ColorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SetVariableToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GetVariableToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ModifiersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InvertToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RGBToCMYToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CoarseFineToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SeparateColorsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CombineColorsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EncoderSpeedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LogicToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.IfGreaterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.IfEqualToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ClosestColorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ListSelectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MathToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AbsoluteValueToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AddToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CeilingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DivideToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FloorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MultiplyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PowerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RemainderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RoundToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SquareRootToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SubtractToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DesignToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GroupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PasteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.SelectNoneToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.updateTimer = New System.Windows.Forms.Timer(Me.components)
        Me.MidiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MidiInToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MidiOutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MidiRangeInToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DynamicMidiInToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DynamicMidiOutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BindablesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BindableControlToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BindableArrayToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AddMenu.SuspendLayout()
        Me.EditMenu.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'AddMenu
        '
        Me.AddMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InputsToolStripMenuItem, Me.ModifiersToolStripMenuItem, Me.LogicToolStripMenuItem, Me.MathToolStripMenuItem, Me.DesignToolStripMenuItem})
        Me.AddMenu.Name = "AddMenu"
        Me.AddMenu.Size = New System.Drawing.Size(156, 136)
        '
        'InputsToolStripMenuItem
        '
        Me.InputsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MidiToolStripMenuItem, Me.BindablesToolStripMenuItem, Me.KeyboardOutToolStripMenuItem, Me.ValueToolStripMenuItem, Me.Value8BitToolStripMenuItem, Me.ColorToolStripMenuItem, Me.SetVariableToolStripMenuItem, Me.GetVariableToolStripMenuItem})
        Me.InputsToolStripMenuItem.Name = "InputsToolStripMenuItem"
        Me.InputsToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.InputsToolStripMenuItem.Text = "Inputs/Outputs"
        '
        'KeyboardOutToolStripMenuItem
        '
        Me.KeyboardOutToolStripMenuItem.Name = "KeyboardOutToolStripMenuItem"
        Me.KeyboardOutToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.KeyboardOutToolStripMenuItem.Text = "Keyboard Out"
        '
        'ValueToolStripMenuItem
        '
        Me.ValueToolStripMenuItem.Name = "ValueToolStripMenuItem"
        Me.ValueToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.ValueToolStripMenuItem.Text = "Value"
        '
        'Value8BitToolStripMenuItem
        '
        Me.Value8BitToolStripMenuItem.Name = "Value8BitToolStripMenuItem"
        Me.Value8BitToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.Value8BitToolStripMenuItem.Text = "Value 8 Bit"
        '
        'ColorToolStripMenuItem
        '
        Me.ColorToolStripMenuItem.Name = "ColorToolStripMenuItem"
        Me.ColorToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.ColorToolStripMenuItem.Text = "Color"
        '
        'SetVariableToolStripMenuItem
        '
        Me.SetVariableToolStripMenuItem.Name = "SetVariableToolStripMenuItem"
        Me.SetVariableToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.SetVariableToolStripMenuItem.Text = "Set Variable"
        '
        'GetVariableToolStripMenuItem
        '
        Me.GetVariableToolStripMenuItem.Name = "GetVariableToolStripMenuItem"
        Me.GetVariableToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.GetVariableToolStripMenuItem.Text = "Get Variable"
        '
        'ModifiersToolStripMenuItem
        '
        Me.ModifiersToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InvertToolStripMenuItem, Me.RGBToCMYToolStripMenuItem, Me.CoarseFineToolStripMenuItem, Me.BitToolStripMenuItem, Me.SeparateColorsToolStripMenuItem, Me.CombineColorsToolStripMenuItem, Me.EncoderSpeedToolStripMenuItem})
        Me.ModifiersToolStripMenuItem.Name = "ModifiersToolStripMenuItem"
        Me.ModifiersToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.ModifiersToolStripMenuItem.Text = "Modifiers"
        '
        'InvertToolStripMenuItem
        '
        Me.InvertToolStripMenuItem.Name = "InvertToolStripMenuItem"
        Me.InvertToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.InvertToolStripMenuItem.Text = "Invert"
        '
        'RGBToCMYToolStripMenuItem
        '
        Me.RGBToCMYToolStripMenuItem.Name = "RGBToCMYToolStripMenuItem"
        Me.RGBToCMYToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.RGBToCMYToolStripMenuItem.Text = "RGB To CMY"
        '
        'CoarseFineToolStripMenuItem
        '
        Me.CoarseFineToolStripMenuItem.Name = "CoarseFineToolStripMenuItem"
        Me.CoarseFineToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.CoarseFineToolStripMenuItem.Text = "Coarse Fine"
        '
        'BitToolStripMenuItem
        '
        Me.BitToolStripMenuItem.Name = "BitToolStripMenuItem"
        Me.BitToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.BitToolStripMenuItem.Text = "8 Bit"
        '
        'SeparateColorsToolStripMenuItem
        '
        Me.SeparateColorsToolStripMenuItem.Name = "SeparateColorsToolStripMenuItem"
        Me.SeparateColorsToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.SeparateColorsToolStripMenuItem.Text = "Separate Colors"
        '
        'CombineColorsToolStripMenuItem
        '
        Me.CombineColorsToolStripMenuItem.Name = "CombineColorsToolStripMenuItem"
        Me.CombineColorsToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.CombineColorsToolStripMenuItem.Text = "Combine Colors"
        '
        'EncoderSpeedToolStripMenuItem
        '
        Me.EncoderSpeedToolStripMenuItem.Name = "EncoderSpeedToolStripMenuItem"
        Me.EncoderSpeedToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.EncoderSpeedToolStripMenuItem.Text = "Encoder Speed"
        '
        'LogicToolStripMenuItem
        '
        Me.LogicToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.IfGreaterToolStripMenuItem, Me.IfEqualToolStripMenuItem, Me.ClosestColorToolStripMenuItem, Me.ListSelectToolStripMenuItem})
        Me.LogicToolStripMenuItem.Name = "LogicToolStripMenuItem"
        Me.LogicToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.LogicToolStripMenuItem.Text = "Logic"
        '
        'IfGreaterToolStripMenuItem
        '
        Me.IfGreaterToolStripMenuItem.Name = "IfGreaterToolStripMenuItem"
        Me.IfGreaterToolStripMenuItem.Size = New System.Drawing.Size(144, 22)
        Me.IfGreaterToolStripMenuItem.Text = "If Greater"
        '
        'IfEqualToolStripMenuItem
        '
        Me.IfEqualToolStripMenuItem.Name = "IfEqualToolStripMenuItem"
        Me.IfEqualToolStripMenuItem.Size = New System.Drawing.Size(144, 22)
        Me.IfEqualToolStripMenuItem.Text = "If Equal"
        '
        'ClosestColorToolStripMenuItem
        '
        Me.ClosestColorToolStripMenuItem.Name = "ClosestColorToolStripMenuItem"
        Me.ClosestColorToolStripMenuItem.Size = New System.Drawing.Size(144, 22)
        Me.ClosestColorToolStripMenuItem.Text = "Closest Color"
        '
        'ListSelectToolStripMenuItem
        '
        Me.ListSelectToolStripMenuItem.Name = "ListSelectToolStripMenuItem"
        Me.ListSelectToolStripMenuItem.Size = New System.Drawing.Size(144, 22)
        Me.ListSelectToolStripMenuItem.Text = "List Selection"
        '
        'MathToolStripMenuItem
        '
        Me.MathToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AbsoluteValueToolStripMenuItem, Me.AddToolStripMenuItem, Me.CeilingToolStripMenuItem, Me.DivideToolStripMenuItem, Me.FloorToolStripMenuItem, Me.MultiplyToolStripMenuItem, Me.PowerToolStripMenuItem, Me.RemainderToolStripMenuItem, Me.RoundToolStripMenuItem, Me.SquareRootToolStripMenuItem, Me.SubtractToolStripMenuItem})
        Me.MathToolStripMenuItem.Name = "MathToolStripMenuItem"
        Me.MathToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.MathToolStripMenuItem.Text = "Math"
        '
        'AbsoluteValueToolStripMenuItem
        '
        Me.AbsoluteValueToolStripMenuItem.Name = "AbsoluteValueToolStripMenuItem"
        Me.AbsoluteValueToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.AbsoluteValueToolStripMenuItem.Text = "Absolute Value"
        '
        'AddToolStripMenuItem
        '
        Me.AddToolStripMenuItem.Name = "AddToolStripMenuItem"
        Me.AddToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.AddToolStripMenuItem.Text = "Add"
        '
        'CeilingToolStripMenuItem
        '
        Me.CeilingToolStripMenuItem.Name = "CeilingToolStripMenuItem"
        Me.CeilingToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.CeilingToolStripMenuItem.Text = "Ceiling"
        '
        'DivideToolStripMenuItem
        '
        Me.DivideToolStripMenuItem.Name = "DivideToolStripMenuItem"
        Me.DivideToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.DivideToolStripMenuItem.Text = "Divide"
        '
        'FloorToolStripMenuItem
        '
        Me.FloorToolStripMenuItem.Name = "FloorToolStripMenuItem"
        Me.FloorToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.FloorToolStripMenuItem.Text = "Floor"
        '
        'MultiplyToolStripMenuItem
        '
        Me.MultiplyToolStripMenuItem.Name = "MultiplyToolStripMenuItem"
        Me.MultiplyToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.MultiplyToolStripMenuItem.Text = "Multiply"
        '
        'PowerToolStripMenuItem
        '
        Me.PowerToolStripMenuItem.Name = "PowerToolStripMenuItem"
        Me.PowerToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.PowerToolStripMenuItem.Text = "Power"
        '
        'RemainderToolStripMenuItem
        '
        Me.RemainderToolStripMenuItem.Name = "RemainderToolStripMenuItem"
        Me.RemainderToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.RemainderToolStripMenuItem.Text = "Remainder"
        '
        'RoundToolStripMenuItem
        '
        Me.RoundToolStripMenuItem.Name = "RoundToolStripMenuItem"
        Me.RoundToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.RoundToolStripMenuItem.Text = "Round"
        '
        'SquareRootToolStripMenuItem
        '
        Me.SquareRootToolStripMenuItem.Name = "SquareRootToolStripMenuItem"
        Me.SquareRootToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.SquareRootToolStripMenuItem.Text = "Square Root"
        '
        'SubtractToolStripMenuItem
        '
        Me.SubtractToolStripMenuItem.Name = "SubtractToolStripMenuItem"
        Me.SubtractToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.SubtractToolStripMenuItem.Text = "Subtract"
        '
        'DesignToolStripMenuItem
        '
        Me.DesignToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GroupToolStripMenuItem})
        Me.DesignToolStripMenuItem.Name = "DesignToolStripMenuItem"
        Me.DesignToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.DesignToolStripMenuItem.Text = "Design"
        '
        'GroupToolStripMenuItem
        '
        Me.GroupToolStripMenuItem.Name = "GroupToolStripMenuItem"
        Me.GroupToolStripMenuItem.Size = New System.Drawing.Size(107, 22)
        Me.GroupToolStripMenuItem.Text = "Group"
        '
        'EditMenu
        '
        Me.EditMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CopyToolStripMenuItem, Me.PasteToolStripMenuItem, Me.ToolStripMenuItem1, Me.SelectNoneToolStripMenuItem, Me.DeleteToolStripMenuItem})
        Me.EditMenu.Name = "AddMenu"
        Me.EditMenu.Size = New System.Drawing.Size(138, 114)
        '
        'CopyToolStripMenuItem
        '
        Me.CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        Me.CopyToolStripMenuItem.Size = New System.Drawing.Size(137, 22)
        Me.CopyToolStripMenuItem.Text = "Copy"
        '
        'PasteToolStripMenuItem
        '
        Me.PasteToolStripMenuItem.Name = "PasteToolStripMenuItem"
        Me.PasteToolStripMenuItem.Size = New System.Drawing.Size(137, 22)
        Me.PasteToolStripMenuItem.Text = "Paste"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(137, 22)
        Me.ToolStripMenuItem1.Text = "Select All"
        '
        'SelectNoneToolStripMenuItem
        '
        Me.SelectNoneToolStripMenuItem.Name = "SelectNoneToolStripMenuItem"
        Me.SelectNoneToolStripMenuItem.Size = New System.Drawing.Size(137, 22)
        Me.SelectNoneToolStripMenuItem.Text = "Select None"
        '
        'DeleteToolStripMenuItem
        '
        Me.DeleteToolStripMenuItem.Name = "DeleteToolStripMenuItem"
        Me.DeleteToolStripMenuItem.Size = New System.Drawing.Size(137, 22)
        Me.DeleteToolStripMenuItem.Text = "Delete"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Size = New System.Drawing.Size(984, 542)
        Me.SplitContainer1.SplitterDistance = 746
        Me.SplitContainer1.TabIndex = 2
        '
        'updateTimer
        '
        Me.updateTimer.Enabled = True
        '
        'MidiToolStripMenuItem
        '
        Me.MidiToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MidiInToolStripMenuItem, Me.MidiOutToolStripMenuItem, Me.MidiRangeInToolStripMenuItem, Me.DynamicMidiInToolStripMenuItem, Me.DynamicMidiOutToolStripMenuItem})
        Me.MidiToolStripMenuItem.Name = "MidiToolStripMenuItem"
        Me.MidiToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.MidiToolStripMenuItem.Text = "Midi"
        '
        'MidiInToolStripMenuItem
        '
        Me.MidiInToolStripMenuItem.Name = "MidiInToolStripMenuItem"
        Me.MidiInToolStripMenuItem.Size = New System.Drawing.Size(171, 22)
        Me.MidiInToolStripMenuItem.Text = "Midi In"
        '
        'MidiOutToolStripMenuItem
        '
        Me.MidiOutToolStripMenuItem.Name = "MidiOutToolStripMenuItem"
        Me.MidiOutToolStripMenuItem.Size = New System.Drawing.Size(171, 22)
        Me.MidiOutToolStripMenuItem.Text = "Midi Out"
        '
        'MidiRangeInToolStripMenuItem
        '
        Me.MidiRangeInToolStripMenuItem.Name = "MidiRangeInToolStripMenuItem"
        Me.MidiRangeInToolStripMenuItem.Size = New System.Drawing.Size(171, 22)
        Me.MidiRangeInToolStripMenuItem.Text = "Midi Range In"
        '
        'DynamicMidiInToolStripMenuItem
        '
        Me.DynamicMidiInToolStripMenuItem.Name = "DynamicMidiInToolStripMenuItem"
        Me.DynamicMidiInToolStripMenuItem.Size = New System.Drawing.Size(171, 22)
        Me.DynamicMidiInToolStripMenuItem.Text = "Dynamic Midi In"
        '
        'DynamicMidiOutToolStripMenuItem
        '
        Me.DynamicMidiOutToolStripMenuItem.Name = "DynamicMidiOutToolStripMenuItem"
        Me.DynamicMidiOutToolStripMenuItem.Size = New System.Drawing.Size(171, 22)
        Me.DynamicMidiOutToolStripMenuItem.Text = "Dynamic Midi Out"
        '
        'BindablesToolStripMenuItem
        '
        Me.BindablesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BindableControlToolStripMenuItem, Me.BindableArrayToolStripMenuItem})
        Me.BindablesToolStripMenuItem.Name = "BindablesToolStripMenuItem"
        Me.BindablesToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.BindablesToolStripMenuItem.Text = "Bindables"
        '
        'BindableControlToolStripMenuItem
        '
        Me.BindableControlToolStripMenuItem.Name = "BindableControlToolStripMenuItem"
        Me.BindableControlToolStripMenuItem.Size = New System.Drawing.Size(163, 22)
        Me.BindableControlToolStripMenuItem.Text = "Bindable Control"
        '
        'BindableArrayToolStripMenuItem
        '
        Me.BindableArrayToolStripMenuItem.Name = "BindableArrayToolStripMenuItem"
        Me.BindableArrayToolStripMenuItem.Size = New System.Drawing.Size(163, 22)
        Me.BindableArrayToolStripMenuItem.Text = "Bindable Array"
        '
        'BindingNodesForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(984, 542)
        Me.Controls.Add(Me.SplitContainer1)
        Me.DoubleBuffered = True
        Me.KeyPreview = True
        Me.Name = "BindingNodesForm"
        Me.Text = "Binding Editor"
        Me.AddMenu.ResumeLayout(False)
        Me.EditMenu.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents AddMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents EditMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents InputsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ValueToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ModifiersToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InvertToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RGBToCMYToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CoarseFineToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeleteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LogicToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents IfGreaterToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MathToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AddToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubtractToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MultiplyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DivideToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents IfEqualToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ColorToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SeparateColorsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CombineColorsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ClosestColorToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ListSelectToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Value8BitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RemainderToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RoundToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SelectNoneToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PasteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents updateTimer As System.Windows.Forms.Timer
    Friend WithEvents SetVariableToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GetVariableToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AbsoluteValueToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CeilingToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FloorToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PowerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SquareRootToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DesignToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GroupToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents KeyboardOutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EncoderSpeedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MidiToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MidiInToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MidiOutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MidiRangeInToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DynamicMidiInToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DynamicMidiOutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BindablesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BindableControlToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BindableArrayToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
