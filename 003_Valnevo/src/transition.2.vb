''' <summary>
''' Fades group attribute overrides over the configured crossfade time. addTransition queues an
''' entry holding the group's current output value, the target, and start and end times in ticks,
''' replacing a queued entry for the same group and attribute. It applies the start value at once.
''' Process, called repeatedly, interpolates active entries linearly. Once an entry's end time
''' passes, Process clears the group's override track, applies the target to the parent, and drops
''' the entry. Both methods lock the queue.
''' </summary>
Public Class transition
    Dim showManager As showData

    Public Structure transitionData
        Dim grp As group
        Dim attribute As Integer
        Dim outTime As Long
        Dim startTime As Long
        Dim startValue As Integer
        Dim targetValue As Integer
        Dim fromAttribute As Boolean
        Dim paletteID As Guid
        Dim parent As group
    End Structure

    Private lastTime As Double = 0
    Private queue As New List(Of transitionData)
    Public Sub New(ByVal sm As showData)
        showManager = sm
    End Sub

    Public Sub Process()
        Dim c As Integer
        If queue.Count = 0 Then Exit Sub

        SyncLock queue

            Dim count As Integer = queue.Count
            Dim b As Integer
            For b = 0 To count - 1
                If count > 0 And b < count Then
                    If DateTime.Now.Ticks >= queue(b).outTime Then
                        If IsNothing(queue(b).grp) = False Then
                            queue(b).grp.clearOverrideTrack(queue(b).attribute, queue(b).fromAttribute)
                        End If

                        If IsNothing(queue(b).parent) = False Then
                            queue(b).parent.setOverrideValue(queue(b).attribute, queue(b).targetValue, True, True, queue(b).paletteID)
                        End If

                        ' Decrementing b and count after RemoveAt keeps the loop on the entry that
                        ' slid into this index.
                        queue.RemoveAt(b)
                        count -= 1
                        b -= 1

                    Else
                        ' Linear interpolation by elapsed ticks. Example: start 0, target 255,
                        ' halfway gives 127.5, which CInt rounds to 128.
                        c = CInt(((DateTime.Now.Ticks - queue(b).startTime) / (queue(b).outTime - queue(b).startTime)) * (queue(b).targetValue - queue(b).startValue)) + queue(b).startValue
                        queue(b).grp.setOverrideValue(queue(b).attribute, c, True, True, queue(b).paletteID)

                    End If
                End If
            Next
        End SyncLock
        lastTime = DateTime.Now.Ticks
    End Sub

    Public Sub addTransition(ByVal g As group, ByVal parent As group, ByVal attr As Integer, ByVal length As Double, ByVal target As Integer, ByVal fromAttributeSelection As Boolean, Optional ByVal paletteID As Guid = Nothing)
        SyncLock queue

            Dim t As New transitionData

            If IsNothing(g) = False Then
                ' Only the first matching entry is removed.
                For i As Integer = 0 To queue.Count - 1
                    If queue(i).grp Is g And queue(i).attribute = attr Then
                        queue.RemoveAt(i)
                        Exit For
                    End If
                Next
                t.grp = g
                t.parent = parent
                t.attribute = attr
                t.fromAttribute = fromAttributeSelection
                t.startValue = g.getOutputValue(attr)
                t.startTime = DateTime.Now.Ticks
                ' crossfadeTime is in seconds, converted to 100 ns ticks.
                t.outTime = DateTime.Now.Ticks + (showManager.settings.crossfadeTime * 10000000)
                t.targetValue = target
                t.paletteID = paletteID
                queue.Add(t)
                ' The override is set to the current output right away, so the group holds its
                ' value until Process takes over.
                t.grp.setOverrideValue(t.attribute, t.startValue, True, True, paletteID)

            End If
        End SyncLock
    End Sub

End Class
