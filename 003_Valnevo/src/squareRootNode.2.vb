''' <summary>
''' Reads one double input and writes its square root to one double output whenever process is
''' called.
''' </summary>
Public Class squareRootNode
    Inherits node

    Sub New()
        Name = "Square Root"
        Me.inputFormat = nodePin.valueType.valDouble
        Me.outputFormat = nodePin.valueType.valDouble
        ' process uses index 0 of each pin list, so keep these the first pins added.
        addInput("Value", True)
        addOutput("Result", True)
        tooltip = "Returns the square root of the given value."
    End Sub

    Public Overrides Sub process()
        ' Negative input gives NaN from Math.Sqrt, and zero gives zero.
        outputs(0).setValue(System.Math.Sqrt(inputs(0).getValue), nodePin.valueType.valDouble, False)
    End Sub
End Class
