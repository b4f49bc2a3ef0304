''' <summary>
''' Outputs a constant the user types in by clicking the node. The number decides whether the output
''' is 16-bit or double, and it is saved as state under "value".
''' </summary>
Public Class ValueNode
    Inherits Valnevo.Node

    ''' <summary>
    ''' The constant sent on each process call; it defaults to 0 until edited or restored.
    ''' </summary>
    Dim Value As Double

    Sub New(ByVal container As Valnevo.NodeContainer)
        MyBase.New(container)

        Name = "Value"
        addOutput("Value")
        tooltip = "Output a numeric value."
        Editable = True

    End Sub

    Public Overrides Sub process()

        outputs(0).setValue(Value, outputFormat, False)

    End Sub

    Public Overrides Sub modify(ByVal loc As System.Drawing.PointF)

        ' Only a click inside the node's bounds opens the editor.
        If bounds.Contains(loc) Then
            Dim t As New TextDialog(Value.ToString, "Input value")
            If t.ShowDialog = Windows.Forms.DialogResult.OK Then
                If IsNumeric(t.Value) Then
                    Value = CDbl(t.Value)

                    ' Gives 16-bit only for a whole number from 0 to 65535 typed without a decimal
                    ' point. For example, "300" is 16-bit, while "300.0", "70000" and "-1" are
                    ' double.
                    If Value > -1 And Value < 65536 And Value = Math.Floor(Value) And Not t.Value.Contains(".") Then
                        outputFormat = NodePin.ValueType.valInt16
                    Else
                        outputFormat = NodePin.ValueType.valDouble
                    End If
                    ' Runs process at once so the new value reaches the output without waiting.
                    process()
                Else
                    MsgBox("Invalid Entry")

                End If
            End If
        End If

    End Sub

    Public Overrides Sub setState(ByVal state As System.Collections.Generic.List(Of Container.nameValuePair))

        For Each p As Container.nameValuePair In state
            If p.name = "value" Then
                ' Only the number is restored here; outputFormat is not recomputed from it.
                Value = CType(p.value, Double)
            End If
        Next
    End Sub

    Public Overrides Function getState() As System.Collections.Generic.List(Of Container.nameValuePair)
        Dim ss As New List(Of Container.nameValuePair)
        Dim s As Container.nameValuePair

        s.name = "value"
        ' Saves the number as text, which setState converts back to Double.
        s.value = Value.ToString

        ss.Add(s)
        Return ss
    End Function


End Class
