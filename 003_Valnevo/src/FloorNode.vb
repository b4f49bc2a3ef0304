''' <summary>
''' Node that rounds its single double input down to a whole number and writes it to its output
''' tagged valInt16, for example 2.9 to 2 and -2.1 to -3.
''' </summary>
Public Class FloorNode
   Inherits Node

   Sub New(ByVal container As NodeContainer)
       MyBase.New(container)

       Me.Name = "Floor"
       Me.inputFormat = NodePin.ValueType.valDouble
       Me.outputFormat = NodePin.ValueType.valDouble
       addInput("Value")
       addOutput("Result")
       Me.tooltip = "Returns the floor of the given value."
   End Sub

   Public Overrides Sub process()
       outputs.Item(0).setValue(Math.Floor(inputs.Item(0).getValue), NodePin.ValueType.valInt16, False)
   End Sub
End Class
