''' <summary>
''' Node that holds a user-entered whole number kept within 0 to 255 and sends it out on one 8-bit
''' output. The number is edited through a dialog in modify and is saved and restored as a "value"
''' pair by getState and setState.
''' </summary>
Public Class value8BitNode
    Inherits node

    Private Value As Double

    Sub New()
        Me.outputFormat = nodePin.valueType.valInt8
        Name = "Value 8 Bit"
        addOutput("Value", True)
        tooltip = "Output an integer value between 0 and 255."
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
                    ' Math.Round rounds midpoints to even, so an entry of "2.5" becomes 2.
                    Value = Math.Round(CDbl(f.Value))
                    ' Clamping follows rounding, so 300.7 becomes 301 and then 255, and -3 becomes
                    ' 0.
                    If Value < 0 Then Value = 0
                    If Value > 255 Then Value = 255
                    ' Processed at once so the output shows the new value right away.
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
                ' Restored values are not rounded or clamped here, so they are used exactly as
                ' saved.
                Value = pair.value
            End If
        Next
    End Sub

    Public Overrides Function getState() As System.Collections.Generic.List(Of container.nameValuePair)
        Dim out As New List(Of container.nameValuePair)
        Dim np As container.nameValuePair
        np.name = "value"
        np.value = Me.Value.ToString
        out.Add(np)
        Return out
    End Function
End Class
