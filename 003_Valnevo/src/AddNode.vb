''' <summary>
''' Adds its two double-format inputs and writes the sum to the single Result output as a double.
''' </summary>
Public Class AddNode
    Inherits Valnevo.Node

    Sub New(ByVal container As Valnevo.NodeContainer)
        MyBase.New(container)

        Name = "Add"
        inputFormat = NodePin.ValueType.valDouble
        outputFormat = NodePin.ValueType.valDouble
        addInput("Value A")
        addInput("Value B")
        addOutput("Result")

        tooltip = "Add the values of the inputs together."

    End Sub

    Public Overrides Sub process()

        ' Pin 0 is Value A and pin 1 is Value B, in the order the constructor added them.
        outputs(0).setValue(inputs(0).getValue + inputs(1).getValue, NodePin.ValueType.valDouble, False)

    End Sub
End Class
