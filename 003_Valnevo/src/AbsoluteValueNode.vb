''' <summary>
''' Node that reads one double from its single input and writes its absolute value to its single
''' output. Both pins are declared double, and process does the whole computation.
''' </summary>
Public Class AbsoluteValueNode
   Inherits Node
   Sub New(ByVal container As NodeContainer)
       MyBase.New(container)

       Me.Name = "Absolute Value"
       Me.inputFormat = NodePin.ValueType.valDouble
       Me.outputFormat = NodePin.ValueType.valDouble
       addInput("Value")
       addOutput("Result")
       Me.tooltip = "Returns the absolute value of the given value."
   End Sub

   Public Overrides Sub process()
       outputs.Item(0).setValue(Math.Abs(inputs.Item(0).getValue), NodePin.ValueType.valDouble, False)
   End Sub
End Class
