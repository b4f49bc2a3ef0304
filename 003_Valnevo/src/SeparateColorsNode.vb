''' <summary>
''' Splits one color input into three 8-bit outputs, R, G and B in that order, recomputed on each
''' process call.
''' </summary>
Public Class SeparateColorsNode
    Inherits Node
    Public Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        Me.Name = "Separate Colors"
        Me.inputFormat = NodePin.ValueType.valColor
        Me.outputFormat = NodePin.ValueType.valInt8
        Me.addInput("Color")
        Me.addOutput("R")
        Me.addOutput("G")
        Me.addOutput("B")
        Me.tooltip = "Separates a color into its red green and blue components."
    End Sub
    'processing - actions taken each time process is called on the node - typically once per frame
    Public Overrides Sub process()
        ' The input is read as a packed ARGB number; alpha is dropped, and each channel comes out
        ' as a byte from 0 to 255.
        Dim modC = Color.FromArgb(Me.inputs(0).getValue)
        Me.outputs(0).setValue(modC.R, NodePin.ValueType.valInt8, False)
        Me.outputs(1).setValue(modC.G, NodePin.ValueType.valInt8, False)
        Me.outputs(2).setValue(modC.B, NodePin.ValueType.valInt8, False)
    End Sub
End Class
