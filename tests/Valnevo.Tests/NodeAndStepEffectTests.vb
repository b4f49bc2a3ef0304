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

    <Fact>
    Public Sub ASingleStepPlaysInBounceModeAndAfterAStepIsAddedInOnceMode()
        Dim group As New groupData(New List(Of Integer) From {1}) With {.groupID = Guid.NewGuid}
        group.attributes.getAttribute(1).value = 40000
        Dim core As New StepEffectCore

        core.addStep(New List(Of groupData) From {group}, 4, 0, 0, "Only")
        core.mode = StepEffectCore.stepModes.Bounce
        core.setInputValues(0.5, 1)
        Assert.Equal(40000, core.getValues(group.groupID).getAttribute(1).value)

        ' Once plays to its last step and holds it, also after another step is added.
        core.mode = StepEffectCore.stepModes.Once
        core.setInputValues(0.9, 1)
        core.addStep(New List(Of groupData) From {group}, 4, 0, 0, "Second")
        core.setInputValues(0.9, 1)
        Assert.Equal(40000, core.getValues(group.groupID).getAttribute(1).value)
    End Sub

End Class
