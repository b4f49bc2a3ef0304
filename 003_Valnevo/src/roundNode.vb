''' <summary>
''' Node that rounds its one double input with Math.Round, whose default sends midpoints to the even
''' neighbour, so 2.5 gives 2 and 3.5 gives 4.
''' </summary>
Public Class roundNode
    Inherits node

    Sub New()
        Name = "Round"
        Me.inputFormat = nodePin.valueType.valDouble
        Me.outputFormat = nodePin.valueType.valDouble
        addInput("Value", True)
        addOutput("Result", True)
        tooltip = "Round the input value to the nearest integer."
    End Sub

    Public Overrides Sub process()
        outputs(0).setValue(System.Math.Round(inputs(0).getValue), nodePin.valueType.valDouble, False)
    End Sub
End Class
