Public Class Value8BitNode
    Inherits Node
    Private Value As Double
    Public Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        Me.outputFormat = NodePin.ValueType.valInt8
        Me.Name = "Value 8 Bit"
        Me.addOutput("Value")
        Me.tooltip = "Output an integer value between 0 and 255."
        Me.Editable = True
    End Sub
    'processing - actions taken each time process is called on the node - typically once per frame
    Public Overrides Sub process()
        ' Sends the value as 8-bit using outputFormat.
        Me.outputs(0).setValue(Me.Value, Me.outputFormat, False)
    End Sub
    'Custom modify function
    Public Overrides Sub modify(ByVal loc As System.Drawing.PointF)
        If bounds.Contains(loc) Then
            'open input dialog to modify value
            Dim Input As New TextDialog(Value.ToString, "Input value")
            If Input.ShowDialog() = Windows.Forms.DialogResult.OK Then
                If IsNumeric(Input.Value) Then
                    ' Rounds to the nearest even value on .5, so "2.5" becomes 2.
                    Me.Value = Math.Round(CDbl(Input.Value))
                    ' Clamped to 0–255, so "300" becomes 255 and "-4" becomes 0.
                    If Me.Value < 0 Then Me.Value = 0
                    If Me.Value > 255 Then Me.Value = 255
                    Me.process()
                Else
                    MsgBox("Invalid Entry")
                End If
            End If
            Input.Dispose()
        End If
    End Sub
    'set node state
    Public Overrides Sub setState(ByVal state As List(Of Container.nameValuePair))
        For Each v In state
            If v.name = "value" Then
                ' Loaded values are not clamped. Only the dialog path enforces 0–255.
                Me.Value = v.value
            End If
        Next
    End Sub
    Public Overrides Function getState() As List(Of Container.nameValuePair)
        Dim tL As New List(Of Container.nameValuePair)
        Dim t As Container.nameValuePair
        t.name = "value" : t.value = Me.Value.ToString
        tL.Add(t)
        Return tL
    End Function
End Class
