''' <summary>
''' Holds one color as a packed ARGB number in a Double field and pushes it to the single color
''' output whenever process runs. modify opens a color dialog only when the click falls inside the
''' node's bounds, and on OK stores the choice and reprocesses at once. getState and setState save
''' and restore that number as text under the key "value".
''' </summary>
Public Class ColorNode
    Inherits Node
    Private Value As Double
    Public Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        Me.outputFormat = NodePin.ValueType.valColor
        Me.Name = "Color"
        Me.addOutput("color")
        Me.tooltip = "Outputs the selected color."
        Me.Editable = True
    End Sub
    'processing - actions taken each time process is called on the node - typically once per frame
    Public Overrides Sub process()
        Me.outputs(0).setValue(Me.Value, NodePin.ValueType.valColor, False)
    End Sub
    'Custom modify function
    Public Overrides Sub modify(ByVal loc As System.Drawing.PointF)
        If bounds.Contains(loc) Then
            'open input dialog to modify value
            Dim Input As New ColorDialog(Color.FromArgb(Me.Value))
            If Input.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ' ToArgb packs alpha, red, green and blue into one Integer, the same form
                ' Color.FromArgb unpacks when the dialog reopens.
                Me.Value = Input.Value.ToArgb
                Me.process()
            End If
        End If
    End Sub
    'set node state
    Public Overrides Sub setState(ByVal state As List(Of Container.nameValuePair))
        For Each v In state
            If v.name = "value" Then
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
