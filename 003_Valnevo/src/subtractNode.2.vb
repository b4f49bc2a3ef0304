''' <summary>
''' Node that outputs Value A minus Value B as a double; for example, A = 10 and B = 3.5 give 6.5.
''' </summary>
Public Class subtractNode
    Inherits node

    Sub New()
        Name = "Subtract"
        Me.inputFormat = nodePin.valueType.valDouble
        Me.outputFormat = nodePin.valueType.valDouble
        addInput("Value A", True)
        addInput("Value B", True)
        addOutput("Result", True)
        tooltip = "Subtract Value B from Value A and output the result."
    End Sub

    Public Overrides Sub process()
        outputs(0).setValue(inputs(0).getValue - inputs(1).getValue, nodePin.valueType.valDouble, False)
    End Sub
End Class
