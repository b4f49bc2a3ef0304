''' <summary>
''' Divides Value A by Value B and writes the double quotient, with zero inputs handled separately.
''' </summary>
Public Class DivideNode
    Inherits Valnevo.Node

    Sub New(ByVal container As Valnevo.NodeContainer)
        MyBase.New(container)

        Name = "Divide"
        inputFormat = NodePin.ValueType.valDouble
        outputFormat = NodePin.ValueType.valDouble
        addInput("Value A")
        addInput("Value B")
        addOutput("Result")
        tooltip = "Divide Value A by Value B and output the result."

    End Sub

    Public Overrides Sub process()

        ' A zero in either input gives 0. With B = 0 this replaces the Infinity or NaN that double
        ' division would give. With A = 0 the result is 0 in any case.
        If inputs(0).getValue = 0 Or inputs(1).getValue = 0 Then
            outputs(0).setValue(0, NodePin.ValueType.valDouble, False)
        Else
            outputs(0).setValue(inputs(0).getValue / inputs(1).getValue, NodePin.ValueType.valDouble, False)
        End If

    End Sub
End Class
