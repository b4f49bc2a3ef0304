Public Class AttributeListTests
    <Fact>
    Public Sub KeyframesInterpolateByTimeAndHoldBeyondTheEnds()
        Dim a As New AttributeData(0)
        a.setValue(1000, 10)
        a.setValue(9000, 20)
        a.setValue(3000, 20)
        Assert.Equal(2, a.values.Count)
        Assert.Equal(2000, a.getValueAtTime(15))
        Assert.Equal(1000, a.getValueAtTime(5))
        Assert.Equal(3000, a.getValueAtTime(25))

        ' A key dragged past another is still read in time order.
        a.setTime(a.values(0).id, 30)
        Assert.Equal(2000, a.getValueAtTime(25))
        a.removeKeyframe(a.values(0).id)
        Assert.Equal(3000, a.getValueAtTime(0))
    End Sub

    <Fact>
    Public Sub SetValueWithoutTimeIsOneValueAtEveryTime()
        Dim a As New AttributeData(0)
        a.setValue(1000, 10)
        a.setValue(9000, 20)
        a.setValue(500)
        Assert.Single(a.values)
        Assert.Equal(500, a.getValueAtTime(15))
        Assert.Equal(500, a.value)
    End Sub

    <Fact>
    Public Sub ClearKeepsTheEntriesAndResetsThem()
        Dim list As New AttributeList(New List(Of Integer) From {3, 5})
        Dim a As AttributeData = list.getAttribute(5)
        a.setValue(100, 2)
        a.track = True
        a.paletteID = Guid.NewGuid()

        list.Clear()

        Assert.Equal({3, 5}, list.getTypeList())
        a = list.getAttribute(5)
        Assert.Empty(a.values)
        Assert.Equal(0, a.getValueAtTime(2))
        Assert.False(a.track)
        Assert.Equal(Guid.Empty, a.paletteID)
    End Sub

    <Fact>
    Public Sub CloneIsDeep()
        Dim list As New AttributeList(New List(Of Integer) From {3})
        list.getAttribute(3).setValue(100, 1)

        Dim copy As AttributeList = list.Clone()
        copy.getAttribute(3).setValue(200, 1)
        copy.getAttribute(3).track = True

        Assert.Equal(100, list.getAttribute(3).getValueAtTime(1))
        Assert.False(list.getAttribute(3).track)
    End Sub
End Class
