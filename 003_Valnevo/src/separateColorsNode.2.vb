''' <summary>
''' Node that splits one color input into red, green and blue bytes on three 8-bit outputs.
''' </summary>
Public Class separateColorsNode
    Inherits node

    Sub New()
        Name = "Separate Colors"
        Me.inputFormat = nodePin.valueType.valColor
        Me.outputFormat = nodePin.valueType.valInt8
        addInput("Color", True)
        addOutput("R", True)
        addOutput("G", True)
        addOutput("B", True)
        tooltip = "Separates a color into its red green and blue components."
    End Sub

    Public Overrides Sub process()
        ' The input is cast to Integer and read as packed ARGB, so for example &HFF8040 yields R
        ' 255, G 128, B 64; alpha is ignored.
        Dim c As System.Drawing.Color = System.Drawing.Color.FromArgb(CInt(inputs(0).getValue))
        outputs(0).setValue(c.R, nodePin.valueType.valInt8, False)
        outputs(1).setValue(c.G, nodePin.valueType.valInt8, False)
        outputs(2).setValue(c.B, nodePin.valueType.valInt8, False)
    End Sub
End Class
