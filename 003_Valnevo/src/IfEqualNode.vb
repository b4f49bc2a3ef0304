''' <summary>
''' Chooses between the Then and Else inputs by testing whether Value A equals Value B. The chosen
''' value is passed on in the format of the pin linked to it.
''' </summary>
Public Class IfEqualNode
    Inherits Valnevo.Node

    Sub New(ByVal container As Valnevo.NodeContainer)
        MyBase.New(container)

        Name = "If Equal"
        inputFormat = NodePin.ValueType.valDouble
        outputFormat = NodePin.ValueType.valDouble
        addInput("Value A")
        addInput("Value B")
        addInput("Then")
        addInput("Else")
        addOutput("Result")
        tooltip = "If Value A equals Value B, Output whatever is connected to ""Then"".
If it's not then output whatever is connected to ""Else""."
    End Sub

    Public Overrides Sub process()
        ' This is exact equality on the pin values, so two doubles that differ only slightly take
        ' the Else branch.
        If inputs(0).getValue = inputs(1).getValue Then
            If inputs(2).IsConnected Then
                ' Copies the format of the first pin linked to Then, so an 8-bit source stays
                ' 8-bit at the output.
                outputs(0).setValue(inputs(2).getValue, inputs(2).ConnectedPins(0).pinFormat, False)
            Else
                ' An unlinked Then passes its own value, labelled as 16-bit.
                outputs(0).setValue(inputs(2).getValue, NodePin.ValueType.valInt16, False)
            End If

        Else

            If inputs(3).IsConnected Then
                outputs(0).setValue(inputs(3).getValue, inputs(3).ConnectedPins(0).pinFormat, False)
            Else
                ' When the inherited ProcessForEachPin flag is set and Else is unlinked, the
                ' output keeps its previous value.
                If ProcessForEachPin Then
                    'Do nothing
                Else
                    outputs(0).setValue(inputs(3).getValue, NodePin.ValueType.valInt16, False)
                End If
            End If

        End If
    End Sub
End Class
