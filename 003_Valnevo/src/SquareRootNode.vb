''' <summary>
''' Node that takes the square root of its single double input with Math.Sqrt and writes a double.
''' For example, 9 gives 3, and any negative input gives NaN.
''' </summary>
Public Class SquareRootNode
   Inherits Node
   Sub New(ByVal container As NodeContainer)
       MyBase.New(container)

       Me.Name = "Square Root"
       Me.inputFormat = NodePin.ValueType.valDouble
       Me.outputFormat = NodePin.ValueType.valDouble
       addInput("Value")
       addOutput("Result")
       Me.tooltip = "Returns the square root of the given value."
   End Sub

   Public Overrides Sub process()
       outputs.Item(0).setValue(Math.Sqrt(inputs.Item(0).getValue), NodePin.ValueType.valDouble, False)
   End Sub
End Class
