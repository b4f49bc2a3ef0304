''' <summary>
''' Sits inside a group and exposes each of its output pins as an input of the enclosing group. A
''' spare pin labelled "Add Input" is kept at the end. Connecting it names the pin, registers it
''' with the GroupNodeContainer and appends a new spare. Disconnecting unregisters the pin and trims
''' unused trailing pins.
''' </summary>
Public Class GroupInputNode
    Inherits Node
    Public Sub New(Container As NodeContainer)
        MyBase.New(Container)
        Name = "Group Input"
        addOutput("Add Input")
        tooltip = "Add inputs that will be available for external node connection."
        ProcessForEachPin = True
    End Sub

    Public Overrides Sub connected(p As NodePin)
        MyBase.connected(p)
        'check to make sure all is good
        If p.ConnectedPins.Count < 2 Then
            Using dialog As New TextDialog(p.Name)
            'Modify p to meet requirements, or abort connection
            If dialog.ShowDialog() = DialogResult.OK Then
                p.Name = dialog.Value
                'set p to the correct pinType
                p.pinFormat = p.ConnectedPins(0).pinFormat

                CType(Me.Container, GroupNodeContainer).RegisterPin(p)
                If outputs(outputs.Count - 1).ConnectedPins.Count > 0 Then
                    addOutput("Add Input")
                End If
            Else
                p.DisconnectAll(False)
            End If
            End Using
        End If
    End Sub

    Public Overrides Sub disconnected(p As NodePin)
        MyBase.disconnected(p)
        If Not p.IsConnected Then
            p.pinFormat = NodePin.ValueType.valDynamic
            CType(Me.Container, GroupNodeContainer).RemovePin(p)
            If outputs.Count > 1 Then
                ' Example: pins [A linked, B just freed, spare] drop the spare and stop at A, and
                ' B becomes the new "Add Input".
                While outputs(outputs.Count - 2).ConnectedPins.Count <= 0
                    outputs.RemoveAt(outputs.Count - 1)
                    If outputs.Count = 1 Then Exit While
                End While
            End If
            outputs(outputs.Count - 1).Name = "Add Input"
        End If
    End Sub

    Public Overrides Sub process()
        'don't need to do anything
    End Sub
End Class
