''' <summary>
''' A cue subdivided, collapsed and moved between levels on the timeline, and markers passed in one
''' step of playback.
''' </summary>
Public Class CueTimingTests

    <Fact>
    Public Sub SubdivideAndCollapseLeaveTheCueAndItsKeysInPlace()
        Dim timeline As New Cue("Timeline")
        Dim cue As New Cue("Cue")
        cue.setLength(4)
        cue.setStartTime(10)
        Dim data As New groupData(New List(Of Integer) From {0})
        data.attributes.getAttribute(0).setValue(1000, 11)
        cue.setTrackingData(New List(Of groupData) From {data})
        timeline.addChild(cue)

        ' Keyframe times are absolute: the key at 11 stays at 11 in the left half.
        cue.subdivide()
        Assert.Equal({10.0, 12.0}, {cue.getChild(0).getStartTime(), cue.getChild(1).getStartTime()})
        Assert.Equal(11.0, cue.getChild(0).getTrackingData()(0).attributes.getAttribute(0).values.Single().time)

        cue.collapse()
        Assert.Equal({10.0, 12.0}, {timeline.getChild(0).getStartTime(), timeline.getChild(1).getStartTime()})
        Assert.Equal(11.0, timeline.getChild(0).getTrackingData()(0).attributes.getAttribute(0).values.Single().time)
    End Sub

    <Fact>
    Public Sub ACueMovedIntoItsSiblingAndBackKeepsItsStart()
        Dim timeline As New Cue("Timeline")
        Dim cue As New Cue("Cue")
        cue.setLength(4)
        cue.setStartTime(10)
        timeline.addChild(cue)
        cue.subdivide()
        Dim right As Cue = cue.getChild(1)

        ' Dragged a row down, the right half goes into the left one, which starts where it ends.
        right.moveToChildLevel(New List(Of Cue) From {right})
        Assert.Same(cue.getChild(0), right.getParent())
        Assert.Equal(12.0, right.getStartTime())

        right.moveToParentLevel()
        Assert.Same(cue, right.getParent())
        Assert.Equal(12.0, right.getStartTime())
    End Sub

    <Fact>
    Public Sub EveryMarkerPassedInOneStepFires()
        NewAppData()
        Dim show As ShowData = NewShow()
        Dim fired As New List(Of Double)
        For Each at In {1.1, 1.2}
            Dim marker As New GotoTimeMarker(at, show)
            AddHandler marker.TimeChanged, Sub(t, scrubbing) fired.Add(at)
            show.markers.Add(marker)
        Next
        TimeHandler.time = 1
        show.transport.setPosition(1.25, True)
        Assert.Equal({1.1, 1.2}, fired)
    End Sub

End Class
