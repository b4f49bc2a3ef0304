''' <summary>
''' Splits a 16-bit input into its high byte (Coarse) and low byte (Fine), each written as an 8-bit
''' output.
''' </summary>
Public Class CoarseFineNode
    Inherits Valnevo.Node

    Sub New(ByVal container As Valnevo.NodeContainer)
        MyBase.New(container)

        Name = "Coarse Fine"
        inputFormat = NodePin.ValueType.valInt16
        outputFormat = NodePin.ValueType.valInt8
        addInput("Value")
        addOutput("Coarse")
        addOutput("Fine")

        tooltip = "Separates a 16 bit value into its coarse and fine components."
    End Sub

    Public Overrides Sub process()

        ' For input 1000, Coarse is Floor(1000 / 256) = 3 and Fine is 1000 Mod 256 = 232, because
        ' 3 × 256 + 232 = 1000.
        outputs(0).setValue(CInt(Math.Floor(inputs(0).getValue / 256)), NodePin.ValueType.valInt8, False)
        outputs(1).setValue(CInt(inputs(0).getValue Mod 256), NodePin.ValueType.valInt8, False)

    End Sub

End Class
