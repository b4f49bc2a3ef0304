''' <summary>
''' Declares a node with double input and output formats but no pins, and its process step does
''' nothing.
''' </summary>
Public Class FixtureValuesNode
    Inherits Node

    Public Sub New(container As NodeContainer)
        MyBase.New(container)
        outputFormat = NodePin.ValueType.valDouble
        inputFormat = NodePin.ValueType.valDouble
        Name = "Fixture Values"
        tooltip = "Get values from the current fixture."
    End Sub

    Public Overrides Sub process()
    End Sub
End Class
