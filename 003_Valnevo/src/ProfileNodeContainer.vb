Public Class ProfileNodeContainer
    Inherits NodeContainer

    'These variables keep track of the I/O nodes in the profile. These can be referenced by
    'effect code to set the values of the effect.
    Public inputNode As AttributeNode
    Public outputNode As FixtureNode
    Public defaultsNode As DefaultsNode

    Public Sub setAttributes(ByVal attributes As effectAttributes)
        If inputNode IsNot Nothing Then
            inputNode.setValues(attributes)
        End If
    End Sub

    Public Function getValues() As Byte()
        ' Requires an output node, set by the constructor or, after loading, by a node named
        ' "Fixture Output".
        Return outputNode.getValues
    End Function

    Public Function getDefaults() As DefaultsNode.NameValue()
        ' Callers must handle Nothing, since the constructor creates no defaults node.
        If Not IsNothing(defaultsNode) Then Return defaultsNode.getValues Else Return Nothing
    End Function

    Public Sub New()
        MyBase.New()

        'Add I/O nodes to the profile
        Nodes.Add(New AttributeNode(Me))
        ' The node just added is the last one in the list. The ±150 offsets place the input left
        ' and the output right.
        inputNode = Nodes(Nodes.Count - 1)
        inputNode.location.X -= 150

        Nodes.Add(New FixtureNode(Me))
        outputNode = Nodes(Nodes.Count - 1)
        outputNode.location.X += 150

    End Sub

    Protected Overrides Sub PreLoadNodes()
        ' Clears the constructor's references so only nodes from the loaded data get rebound by
        ' LoadNodeHandler.
        inputNode = Nothing
        outputNode = Nothing
    End Sub

    Protected Overrides Sub PostLoadNodes()
        'Initialize the I/O nodes
        setAttributes(New effectAttributes(New List(Of Integer)))
    End Sub

    Protected Overrides Sub LoadNodeHandler(ByVal nodeName As String, ByVal nodeObject As Node)
        ' Matching is by node name, so these strings must equal the names the node classes give
        ' themselves.
        Select Case nodeName
            Case "Attributes"
                inputNode = nodeObject
            Case "Fixture Output"
                outputNode = nodeObject
            Case "Fixture Defaults"
                defaultsNode = nodeObject
        End Select
    End Sub

    Public Overrides Sub Execute()
        'Sends values to the attribute node, starting the evaluation chain for the profile.
        SyncLock syncObject
            ' The input node runs first because it seeds the chain. Other source nodes run
            ' afterwards, and the input node is skipped in the loop so it is not processed twice.
            DebugEngine.Reset()
            inputNode.process()
            For n As Integer = 0 To Nodes.Count - 1
                If Nodes(n) IsNot inputNode AndAlso Nodes(n).isSource Then
                    Nodes(n).process()
                End If
            Next
        End SyncLock
    End Sub

End Class
