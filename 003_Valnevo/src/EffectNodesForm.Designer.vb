<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EffectNodesForm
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
        Me.EffectSettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ValueToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Value8BitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ColorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SetVariableToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GetVariableToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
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
        Me.GeneratorsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SineWaveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CircleToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SquareToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RandomToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AudioInputToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ModifiersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InvertToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RGBToCMYToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CoarseFineToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SeparateColorsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CombineColorsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LogicToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.IfGreaterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.IfEqualToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ClosestColorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ListSelectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PasteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SelectAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SelectNoneToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EffectUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.DesignToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GroupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AddMenu.SuspendLayout()
        Me.EditMenu.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.SuspendLayout()
        Me.SuspendLayout()
        '
        'AddMenu
        '
        Me.AddMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InputsToolStripMenuItem, Me.MathToolStripMenuItem, Me.GeneratorsToolStripMenuItem, Me.ModifiersToolStripMenuItem, Me.LogicToolStripMenuItem, Me.DesignToolStripMenuItem})
        Me.AddMenu.Name = "AddMenu"
        Me.AddMenu.Size = New System.Drawing.Size(156, 158)
        '
        'InputsToolStripMenuItem
        '
        Me.InputsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EffectSettingsToolStripMenuItem, Me.ValueToolStripMenuItem, Me.Value8BitToolStripMenuItem, Me.ColorToolStripMenuItem, Me.SetVariableToolStripMenuItem, Me.GetVariableToolStripMenuItem})
        Me.InputsToolStripMenuItem.Name = "InputsToolStripMenuItem"
        Me.InputsToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.InputsToolStripMenuItem.Text = "Inputs/Outputs"
        '
        'EffectSettingsToolStripMenuItem
        '
        Me.EffectSettingsToolStripMenuItem.Name = "EffectSettingsToolStripMenuItem"
        Me.EffectSettingsToolStripMenuItem.Size = New System.Drawing.Size(149, 22)
        Me.EffectSettingsToolStripMenuItem.Text = "Effect Settings"
        '
        'ValueToolStripMenuItem
        '
        Me.ValueToolStripMenuItem.Name = "ValueToolStripMenuItem"
        Me.ValueToolStripMenuItem.Size = New System.Drawing.Size(149, 22)
        Me.ValueToolStripMenuItem.Text = "Value"
        '
        'Value8BitToolStripMenuItem
        '
        Me.Value8BitToolStripMenuItem.Name = "Value8BitToolStripMenuItem"
        Me.Value8BitToolStripMenuItem.Size = New System.Drawing.Size(149, 22)
        Me.Value8BitToolStripMenuItem.Text = "Value 8 Bit"
        '
        'ColorToolStripMenuItem
        '
        Me.ColorToolStripMenuItem.Name = "ColorToolStripMenuItem"
        Me.ColorToolStripMenuItem.Size = New System.Drawing.Size(149, 22)
        Me.ColorToolStripMenuItem.Text = "Color"
        '
        'SetVariableToolStripMenuItem
        '
        Me.SetVariableToolStripMenuItem.Name = "SetVariableToolStripMenuItem"
        Me.SetVariableToolStripMenuItem.Size = New System.Drawing.Size(149, 22)
        Me.SetVariableToolStripMenuItem.Text = "Set Variable"
        '
        'GetVariableToolStripMenuItem
        '
        Me.GetVariableToolStripMenuItem.Name = "GetVariableToolStripMenuItem"
        Me.GetVariableToolStripMenuItem.Size = New System.Drawing.Size(149, 22)
        Me.GetVariableToolStripMenuItem.Text = "Get Variable"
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
        'GeneratorsToolStripMenuItem
        '
        Me.GeneratorsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SineWaveToolStripMenuItem, Me.CircleToolStripMenuItem, Me.SquareToolStripMenuItem, Me.RandomToolStripMenuItem, Me.AudioInputToolStripMenuItem})
        Me.GeneratorsToolStripMenuItem.Name = "GeneratorsToolStripMenuItem"
        Me.GeneratorsToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.GeneratorsToolStripMenuItem.Text = "Generators"
        '
        'SineWaveToolStripMenuItem
        '
        Me.SineWaveToolStripMenuItem.Name = "SineWaveToolStripMenuItem"
        Me.SineWaveToolStripMenuItem.Size = New System.Drawing.Size(137, 22)
        Me.SineWaveToolStripMenuItem.Text = "Sine Wave"
        '
        'CircleToolStripMenuItem
        '
        Me.CircleToolStripMenuItem.Name = "CircleToolStripMenuItem"
        Me.CircleToolStripMenuItem.Size = New System.Drawing.Size(137, 22)
        Me.CircleToolStripMenuItem.Text = "Circle"
        '
        'SquareToolStripMenuItem
        '
        Me.SquareToolStripMenuItem.Name = "SquareToolStripMenuItem"
        Me.SquareToolStripMenuItem.Size = New System.Drawing.Size(137, 22)
        Me.SquareToolStripMenuItem.Text = "Square"
        '
        'RandomToolStripMenuItem
        '
        Me.RandomToolStripMenuItem.Name = "RandomToolStripMenuItem"
        Me.RandomToolStripMenuItem.Size = New System.Drawing.Size(137, 22)
        Me.RandomToolStripMenuItem.Text = "Random"
        '
        'AudioInputToolStripMenuItem
        '
        Me.AudioInputToolStripMenuItem.Name = "AudioInputToolStripMenuItem"
        Me.AudioInputToolStripMenuItem.Size = New System.Drawing.Size(137, 22)
        Me.AudioInputToolStripMenuItem.Text = "Audio Input"
        '
        'ModifiersToolStripMenuItem
        '
        Me.ModifiersToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InvertToolStripMenuItem, Me.RGBToCMYToolStripMenuItem, Me.CoarseFineToolStripMenuItem, Me.BitToolStripMenuItem, Me.SeparateColorsToolStripMenuItem, Me.CombineColorsToolStripMenuItem})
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
        'EditMenu
        '
        Me.EditMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CopyToolStripMenuItem, Me.PasteToolStripMenuItem, Me.SelectAllToolStripMenuItem, Me.SelectNoneToolStripMenuItem, Me.DeleteToolStripMenuItem})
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
        'SelectAllToolStripMenuItem
        '
        Me.SelectAllToolStripMenuItem.Name = "SelectAllToolStripMenuItem"
        Me.SelectAllToolStripMenuItem.Size = New System.Drawing.Size(137, 22)
        Me.SelectAllToolStripMenuItem.Text = "Select All"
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
        'EffectUpdate
        '
        Me.EffectUpdate.Interval = 33
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.SplitContainer2)
        Me.SplitContainer1.Size = New System.Drawing.Size(984, 542)
        Me.SplitContainer1.SplitterDistance = 726
        Me.SplitContainer1.TabIndex = 2
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.SplitContainer2.Size = New System.Drawing.Size(254, 542)
        Me.SplitContainer2.SplitterDistance = 159
        Me.SplitContainer2.TabIndex = 0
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
        Me.GroupToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.GroupToolStripMenuItem.Text = "Group"
        '
        'EffectNodesForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(984, 542)
        Me.Controls.Add(Me.SplitContainer1)
        Me.DoubleBuffered = True
        Me.KeyPreview = True
        Me.Name = "EffectNodesForm"
        Me.Text = "Effect Nodes"
        Me.AddMenu.ResumeLayout(False)
        Me.EditMenu.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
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
    Friend WithEvents DeleteToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LogicToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents IfGreaterToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MathToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AddToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SubtractToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MultiplyToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DivideToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents IfEqualToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ColorToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SeparateColorsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CombineColorsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ClosestColorToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ListSelectToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Value8BitToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EffectSettingsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GeneratorsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SineWaveToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CircleToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SquareToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RandomToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RemainderToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RoundToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AudioInputToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SelectAllToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SelectNoneToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CopyToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PasteToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EffectUpdate As Timer
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents SetVariableToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GetVariableToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AbsoluteValueToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CeilingToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FloorToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PowerToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SquareRootToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SplitContainer2 As SplitContainer
    Friend WithEvents DesignToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GroupToolStripMenuItem As ToolStripMenuItem
End Class
