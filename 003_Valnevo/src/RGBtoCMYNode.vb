''' <summary>
''' Turns 8 bit red, green and blue values on three inputs into their cyan, magenta and yellow
''' complements on three outputs, pairing each input with the output at the same position.
''' </summary>
Public Class RGBtoCMYNode
    Inherits Valnevo.Node


    Sub New(ByVal container As Valnevo.NodeContainer)
        MyBase.New(container)

        Name = "RGB to CMY"
        inputFormat = NodePin.ValueType.valInt8
        outputFormat = NodePin.ValueType.valInt8
        ' The order of these calls sets the pin indices that process reads, so R, G and B must
        ' stay first, second and third to pair with C, M and Y.
        addInput("R")
        addInput("G")
        addInput("B")
        addOutput("C")
        addOutput("M")
        addOutput("Y")

        tooltip = "Convert from RGB to CMY."
    End Sub

    Public Overrides Sub process()

        ' Each channel is the 8 bit complement of its colour, so R 200 gives C 55 and 255 gives 0.
        outputs(0).setValue(255 - inputs(0).getValue, NodePin.ValueType.valInt8, False)
        outputs(1).setValue(255 - inputs(1).getValue, NodePin.ValueType.valInt8, False)
        outputs(2).setValue(255 - inputs(2).getValue, NodePin.ValueType.valInt8, False)

    End Sub

End Class
