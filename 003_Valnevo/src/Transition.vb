''' <summary>
''' Fades group attribute values over time. addTransition queues an entry that starts at the group's
''' current output and ends crossfadeTime seconds later. Process is called repeatedly: it
''' interpolates each running entry linearly and writes the result as an override on its group. Once
''' an entry's end time has passed, Process clears the group's override track, writes the target
''' onto the parent group and drops the entry. Both methods hold the queue lock while they change
''' the list.
''' </summary>
Public Class Transition
    'this class processes transitions between cues

    Dim showManager As ShowData
    Public Sub New(sm As ShowData)
        showManager = sm
    End Sub
    ''' <summary>
    ''' Times are DateTime ticks, which are 100 ns each, so outTime - startTime is the fade length
    ''' in ticks.
    ''' </summary>
    Structure transitionData
        Dim grp As Group
        Dim attribute As Integer
        Dim outTime As Long
        Dim startTime As Long
        Dim startValue As Integer
        Dim targetValue As Integer
        Dim fromAttribute As Boolean
        Dim paletteID As Guid
        Dim parent As Group
    End Structure

    Dim lastTime As Double = 0
    Dim queue As New List(Of transitionData)
    Public Sub Process()
        ' A quick unlocked check skips the lock when nothing is queued.
        If queue.Count <> 0 Then
            SyncLock queue 'ensure that the list is not going to be modified whilst a transition is being worked on
                Dim c = queue.Count
                For n = 0 To c - 1
                    ' The loop bound was fixed at the start, so after removals this guard stops n
                    ' from going past the shrunken list.
                    If c > 0 And n < c Then

                        If DateTime.Now.Ticks >= queue(n).outTime Then
                            If Not IsNothing(queue(n).grp) Then
                                queue(n).grp.clearOverrideTrack(queue(n).attribute, queue(n).fromAttribute)
                            End If
                            If Not IsNothing(queue(n).parent) Then
                                queue(n).parent.setOverrideValue(queue(n).attribute, queue(n).targetValue, True, True, queue(n).paletteID)
                            End If
                            ' Decrementing n and c makes the next pass look again at index n,
                            ' where the following entry has moved, so no entry is skipped.
                            queue.RemoveAt(n)
                            c -= 1
                            n -= 1
                        Else
                            ' With startTime 0 and outTime 10,000,000 (one second), 2,500,000
                            ' ticks in gives 0.25. From 0 towards 255 that yields CInt(63.75) =
                            ' 64.
                            Dim timeAlpha = (DateTime.Now.Ticks - queue(n).startTime) / (queue(n).outTime - queue(n).startTime)
                            Dim interp As Integer = CInt(timeAlpha * (queue(n).targetValue - queue(n).startValue)) + queue(n).startValue
                            queue(n).grp.setOverrideValue(queue(n).attribute, interp, True, True, queue(n).paletteID)
                        End If
                    End If
                Next n
            End SyncLock
            lastTime = DateTime.Now.Ticks
        End If
    End Sub


    Public Sub addTransition(ByVal g As Group, parent As Group, attr As Integer, length As Double, target As Integer, fromAttributeSelection As Boolean, Optional paletteID As Guid = Nothing)
        SyncLock queue
            Dim tD As New transitionData
            If Not IsNothing(g) Then
                ' Only the first queued entry for the same group and attribute is removed, so the
                ' new fade replaces it and starts from the current output instead of running
                ' alongside it.
                For n = 0 To queue.Count - 1
                    If queue(n).grp Is g And queue(n).attribute = attr Then
                        queue.RemoveAt(n)
                        Exit For
                    End If
                Next
                tD.grp = g
                tD.parent = parent
                tD.attribute = attr
                tD.fromAttribute = fromAttributeSelection
                tD.startValue = g.getOutputValue(attr)
                tD.startTime = DateTime.Now.Ticks
                ' The length argument is not read; every fade lasts the show's crossfadeTime
                ' seconds, converted to ticks.
                tD.outTime = DateTime.Now.Ticks + (showManager.settings.crossfadeTime * TimeSpan.TicksPerSecond)
                tD.targetValue = target
                tD.paletteID = paletteID
                queue.Add(tD)
                'init transition, make sure all affected groups have the correct groupOverride value, and set it where necessary
                tD.grp.setOverrideValue(tD.attribute, tD.startValue, True, True, paletteID)
            End If
        End SyncLock
    End Sub

End Class
