''' <summary>
''' Multiplies Value A by Value B and writes the product to the single Result output as a double.
''' </summary>
Public Class MultiplyNode
    Inherits Valnevo.Node

    Sub New(ByVal container As Valnevo.NodeContainer)
        MyBase.New(container)

        Name = "Multiply"
        inputFormat = NodePin.ValueType.valDouble
        outputFormat = NodePin.ValueType.valDouble
        addInput("Value A")
        addInput("Value B")
        addOutput("Result")
        tooltip = "Multiply Value A by Value B and output the result."

    End Sub

    Public Overrides Sub process()

        ' Pin 0 is Value A and pin 1 is Value B; no range check is applied.
        outputs(0).setValue(inputs(0).getValue * inputs(1).getValue, NodePin.ValueType.valDouble, False)

    End Sub
End Class
