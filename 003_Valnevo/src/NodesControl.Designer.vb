<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NodesControl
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
        Me.components = New System.ComponentModel.Container()
        Me.AddMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.InputsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FixtureDefaultsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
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
        Me.EditMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PasteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.SelectNoneToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AddMenu.SuspendLayout()
        Me.EditMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'AddMenu
        '
        Me.AddMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InputsToolStripMenuItem, Me.ModifiersToolStripMenuItem, Me.LogicToolStripMenuItem, Me.MathToolStripMenuItem})
        Me.AddMenu.Name = "AddMenu"
        Me.AddMenu.Size = New System.Drawing.Size(156, 92)
        '
        'InputsToolStripMenuItem
        '
        Me.InputsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FixtureDefaultsToolStripMenuItem, Me.ValueToolStripMenuItem, Me.Value8BitToolStripMenuItem, Me.ColorToolStripMenuItem, Me.SetVariableToolStripMenuItem, Me.GetVariableToolStripMenuItem})
        Me.InputsToolStripMenuItem.Name = "InputsToolStripMenuItem"
        Me.InputsToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.InputsToolStripMenuItem.Text = "Inputs/Outputs"
        '
        'FixtureDefaultsToolStripMenuItem
        '
        Me.FixtureDefaultsToolStripMenuItem.Name = "FixtureDefaultsToolStripMenuItem"
        Me.FixtureDefaultsToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.FixtureDefaultsToolStripMenuItem.Text = "Fixture Defaults"
        '
        'ValueToolStripMenuItem
        '
        Me.ValueToolStripMenuItem.Name = "ValueToolStripMenuItem"
        Me.ValueToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.ValueToolStripMenuItem.Text = "Value"
        '
        'Value8BitToolStripMenuItem
        '
        Me.Value8BitToolStripMenuItem.Name = "Value8BitToolStripMenuItem"
        Me.Value8BitToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.Value8BitToolStripMenuItem.Text = "Value 8 Bit"
        '
        'ColorToolStripMenuItem
        '
        Me.ColorToolStripMenuItem.Name = "ColorToolStripMenuItem"
        Me.ColorToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.ColorToolStripMenuItem.Text = "Color"
        '
        'SetVariableToolStripMenuItem
        '
        Me.SetVariableToolStripMenuItem.Name = "SetVariableToolStripMenuItem"
        Me.SetVariableToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.SetVariableToolStripMenuItem.Text = "Set Variable"
        '
        'GetVariableToolStripMenuItem
        '
        Me.GetVariableToolStripMenuItem.Name = "GetVariableToolStripMenuItem"
        Me.GetVariableToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.GetVariableToolStripMenuItem.Text = "Get Variable"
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
        'NodesControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.DoubleBuffered = True
        Me.Name = "NodesControl"
        Me.AddMenu.ResumeLayout(False)
        Me.EditMenu.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents AddMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents InputsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FixtureDefaultsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ValueToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Value8BitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ColorToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SetVariableToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GetVariableToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ModifiersToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InvertToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RGBToCMYToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CoarseFineToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SeparateColorsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CombineColorsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LogicToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents IfGreaterToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents IfEqualToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ClosestColorToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ListSelectToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MathToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AbsoluteValueToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AddToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CeilingToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DivideToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FloorToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MultiplyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PowerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RemainderToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RoundToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SquareRootToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubtractToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents CopyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PasteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SelectNoneToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeleteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
