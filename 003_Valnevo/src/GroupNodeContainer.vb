''' <summary>
''' Holds the nodes of a group, starting with an input node moved 150 units left and an output node
''' moved 150 units right. Pins that are added or removed are announced through events to whatever
''' listens to this container. Execute runs the group by processing each source node while holding
''' the container's lock.
''' </summary>
Public Class GroupNodeContainer
    Inherits NodeContainer
    Public Event PinAdded(pin As NodePin)
    Public Event PinRemoved(pin As NodePin)

    Public Sub New()
        '' Add default input and output nodes
        Nodes.Add(New GroupInputNode(Me))
        Nodes(Nodes.Count - 1).location.X -= 150
        Nodes.Add(New GroupOutputNode(Me))
        Nodes(Nodes.Count - 1).location.X += 150
    End Sub

    Public Sub RegisterPin(pin As NodePin)
        RaiseEvent PinAdded(pin)
    End Sub

    Public Sub RemovePin(pin As NodePin)
        RaiseEvent PinRemoved(pin)
    End Sub

    Public Overrides Sub Execute()
        SyncLock syncObject
            DebugEngine.Reset()
            For n As Integer = 0 To Nodes.Count - 1
                If Nodes(n).isSource() Then ' Let every starting node the opportunity to kickstart the graph.
                    Nodes(n).process()
                End If
            Next
        End SyncLock
    End Sub

    Protected Overrides Sub LoadNodeHandler(nodeName As String, nodeObject As Valnevo.Node)
        ' In an individually processed group, every loaded node is set to process per pin.
        If Me.IsIndividuallyProcessed Then
            nodeObject.ProcessForEachPin = True
        End If
    End Sub

    Protected Overrides Sub PostLoadNodes()
        MyBase.PostLoadNodes()
    End Sub
End Class
