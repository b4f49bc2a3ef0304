''' <summary>
''' Evaluates two inputs and if one is greater than another passes a selected value on, otherwise emmits a different value
''' </summary>
Public Class IfGreaterNode
    Inherits Valnevo.Node

    ''' <summary>
    ''' Applies only when A is not greater and Else is unlinked. True writes Else's own value; False
    ''' leaves the output unchanged.
    ''' </summary>
    Public Property HaltOutputOnDisconnectedElse As Boolean

    Sub New(ByVal container As Valnevo.NodeContainer)
        MyBase.New(container)

        Name = "If Greater"
        inputFormat = NodePin.ValueType.valDouble
        outputFormat = NodePin.ValueType.valDouble
        addInput("Value A")
        addInput("Value B")
        addInput("Then")
        addInput("Else")
        addOutput("Result")

        tooltip = "If Value A is greater than Value B, Output whatever is connected to ""Then"".
If it's not then output whatever is connected to ""Else""."

    End Sub

    Public Overrides Sub process()

        ' The test is strictly greater, so equal values take the Else branch.
        If inputs(0).getValue > inputs(1).getValue Then
            'Then connnected                
            If inputs(2).IsConnected Then
                ' Copies the format of the first pin linked to Then, so the source's format
                ' reaches the output.
                outputs(0).setValue(inputs(2).getValue, inputs(2).ConnectedPins(0).pinFormat, False)
            Else
                ' An unlinked Then passes its own value in the node's outputFormat, set to double
                ' in the constructor.
                outputs(0).setValue(inputs(2).getValue, outputFormat, False)
            End If

        Else
            'Else connected
            If inputs(3).IsConnected Then
                outputs(0).setValue(inputs(3).getValue, inputs(3).ConnectedPins(0).pinFormat, False)
            Else
                If HaltOutputOnDisconnectedElse Then
                    ' With the flag False, nothing is written and downstream nodes keep the last
                    ' result.
                    outputs(0).setValue(inputs(3).getValue, outputFormat, False)
                End If
            End If
        End If


    End Sub

    Public Overrides Function getState() As System.Collections.Generic.List(Of Container.nameValuePair)
        ' Saves the flag as one pair whose value is Boolean.ToString, either "True" or "False".
        Return New List(Of Container.nameValuePair)(New Container.nameValuePair() {New Container.nameValuePair() With {.name = "HaltOutputOnDisconnectedElse", .value = HaltOutputOnDisconnectedElse.ToString}})
    End Function

    Public Overrides Sub setState(ByVal state As System.Collections.Generic.List(Of Container.nameValuePair))

        For Each p As Container.nameValuePair In state

            If p.name = "HaltOutputOnDisconnectedElse" Then
                ' Only the exact text "True" sets the flag; any other value clears it.
                HaltOutputOnDisconnectedElse = p.value = "True"
            End If
 
        Next
    End Sub

End Class
