''' <summary>
''' Mirrors the group input node: each input pin placed here becomes an output of the enclosing
''' group. A spare "Add Output" pin sits at the end. Its first connection names and registers it and
''' adds a new spare. Every disconnect resets the pin, unregisters it and trims unconnected trailing
''' pins. process only raises Processed with this node as sender.
''' </summary>
Public Class GroupOutputNode
    Inherits Node

    Public Sub New(Container As NodeContainer)
        MyBase.New(Container)
        Name = "Group Output"
        addInput("Add Output")
        tooltip = "Add outputs that will be available for external node connection."
        ProcessForEachPin = True
    End Sub

    Public Overrides Sub connected(p As NodePin)
        MyBase.connected(p)

        'check to make sure all is good
        If p.ConnectedPins.Count < 2 Then
            Dim dialog As New TextDialog(p.Name)
            'Modify p to meet requirements, or abort connection
            If dialog.ShowDialog() = DialogResult.OK Then
                p.Name = dialog.Value
                'set p to the correct pinType
                p.pinFormat = p.ConnectedPins(0).pinFormat

                CType(Me.Container, GroupNodeContainer).RegisterPin(p)
                If inputs(inputs.Count - 1).ConnectedPins.Count > 0 Then
                    addInput("Add Output")
                End If
            Else
                p.DisconnectAll(False)
            End If
        End If
    End Sub

    Public Overrides Sub disconnected(p As NodePin)
        MyBase.disconnected(p)
        p.pinFormat = NodePin.ValueType.valDynamic
        CType(Me.Container, GroupNodeContainer).RemovePin(p)
        If inputs.Count > 1 Then
            While inputs(inputs.Count - 2).ConnectedPins.Count <= 0
                inputs.RemoveAt(inputs.Count - 1)
                If inputs.Count = 1 Then Exit While
            End While
        End If
        inputs(inputs.Count - 1).Name = "Add Output"
    End Sub

    Public Event Processed(sender As Object)
    Public Overrides Sub process()
        RaiseEvent Processed(Me)
    End Sub
End Class
