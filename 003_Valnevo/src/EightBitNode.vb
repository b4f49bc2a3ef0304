''' <summary>
''' Outputs only the coarse, high byte of a 16-bit input as an 8-bit value.
''' </summary>
Public Class EightBitNode
    Inherits Valnevo.Node

    Sub New(ByVal container As Valnevo.NodeContainer)

        MyBase.New(container)

        Name = "8 Bit"
        inputFormat = NodePin.ValueType.valInt16
        outputFormat = NodePin.ValueType.valInt8
        addInput("Value")
        addOutput("Result")

        tooltip = "Gets the coarse (8 bit) component from a 16 bit value."

    End Sub

    Public Overrides Sub process()
        ' Integer division by 256 drops the low byte: 1000 gives 3 and 255 gives 0.
        outputs(0).setValue(CInt(Math.Floor(inputs(0).getValue / 256)), NodePin.ValueType.valInt8, False)
    End Sub

End Class
