''' <summary>
''' Links between node pins, and step effects as they play.
''' </summary>
Public Class NodeAndStepEffectTests

    <Fact>
    Public Sub AnInputDraggedOntoAnOutputIsLinkedOnce()
        Dim container As New GroupNodeContainer
        Dim source As New AbsoluteValueNode(container), target As New AbsoluteValueNode(container)
        Dim sourcePins As New List(Of NodePin), targetPins As New List(Of NodePin)
        source.getPins(sourcePins)
        target.getPins(targetPins)

        ' The drag starts on the target's input and ends on the source's output.
        targetPins(0).connect(sourcePins(1))

        Assert.Equal({sourcePins(1)}, targetPins(0).ConnectedPins)
        Assert.Equal({targetPins(0)}, sourcePins(1).ConnectedPins)
    End Sub

End Class
