''' <summary>
''' Node that outputs a user-entered number, choosing a 16-bit integer format for whole numbers in
''' range and a double otherwise. The number is saved and restored as a "value" pair by getState and
''' setState.
''' </summary>
Public Class valueNode
    Inherits node

    Private Value As Double

    Sub New()
        Name = "Value"
        addOutput("Value", True)
        tooltip = "Output a numeric value."
    End Sub

    Public Overrides Sub process()
        outputs(0).setValue(Value, Me.outputFormat, False)
    End Sub

    Public Overrides Sub modify(ByVal loc As PointF)
        If bounds.Contains(loc) Then
            Dim f As New textDialog(Value.ToString, "Input value")
            Dim D As DialogResult = f.ShowDialog()
            If D = Windows.Forms.DialogResult.OK Then
                If IsNumeric(f.Value) Then
                    Value = CDbl(f.Value)
                    ' Integer format needs a value from 0 to 65535, no fractional part and no
                    ' decimal point in the typed text: "42" gives valInt16, while "42.0", "-1" and
                    ' "70000" give valDouble.
                    If Value > -1 And Value < UInt16.MaxValue + 1 And Value = Math.Floor(Value) And Not f.Value.Contains(".") Then
                        Me.outputFormat = nodePin.valueType.valInt16
                    Else
                        Me.outputFormat = nodePin.valueType.valDouble
                    End If
                    ' Processed at once so the output shows the new value and format right away.
                    process()
                Else
                    MsgBox("Invalid Entry")
                End If
            End If
        End If
    End Sub

    Public Overrides Sub setState(ByVal state As List(Of container.nameValuePair))
        For Each pair In state
            If pair.name = "value" Then
                ' Only the number is restored; outputFormat is not part of the saved state, so
                ' after loading it keeps its initial value.
                Value = pair.value
            End If
        Next
    End Sub

    Public Overrides Function getState() As System.Collections.Generic.List(Of container.nameValuePair)
        Dim out As New List(Of container.nameValuePair)
        Dim np As container.nameValuePair
        np.name = "value"
        np.value = Value.ToString
        out.Add(np)
        Return out
    End Function
End Class
