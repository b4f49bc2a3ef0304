''' <summary>
''' Node that raises its first input (Base) to the power of its second (Power) with Math.Pow and
''' writes a double result. For example, 2 and 3 give 8, while -8 and 0.5 give NaN.
''' </summary>
Public Class PowerNode
   Inherits Node
   Sub New(ByVal container As NodeContainer)
       MyBase.New(container)

       Me.Name = "Power"
       Me.inputFormat = NodePin.ValueType.valDouble
       Me.outputFormat = NodePin.ValueType.valDouble
       addInput("Base")
       addInput("Power")
       addOutput("Result")
       Me.tooltip = "Returns a specified number raised to the specified power."
   End Sub

   Public Overrides Sub process()
       outputs.Item(0).setValue(Math.Pow(inputs.Item(0).getValue, inputs.Item(1).getValue), NodePin.ValueType.valDouble, False)
   End Sub
End Class
