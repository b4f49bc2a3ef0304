''' <summary>
''' Mirrors its input across the 16-bit range by subtracting it from 65535, and writes the result as
''' 16-bit.
''' </summary>
Public Class InvertNode
    Inherits Valnevo.Node

    Sub New(ByVal container As NodeContainer)
        MyBase.New(container)

        Name = "Invert"
        addInput("Value")
        addOutput("Result")

        tooltip = "Return the 16 bit inverse of the given number."

    End Sub

    Public Overrides Sub process()

        ' For example, 0 becomes 65535 and 1000 becomes 64535.
        outputs(0).setValue(65535 - inputs(0).getValue, NodePin.ValueType.valInt16, False)

    End Sub

End Class
