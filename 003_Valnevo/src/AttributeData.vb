''' <summary>
''' One attribute of a group over cue time: keyframes at absolute show times, the value last set,
''' and the flags that Group and the cue code keep with it.
''' </summary>
Public Class AttributeData
    ''' <summary>
    ''' A value type: a key read out of values is a copy, so write the changed copy back.
    ''' </summary>
    Public Structure keyframe
        Public time As Double
        Public value As Integer
        Public id As Guid
    End Structure

    Public type As Integer
    ''' <summary>
    ''' Kept in no particular order (dragged keys are not re-sorted); getValueAtTime finds the
    ''' neighbours of a time by their times. Only the keys are saved with a cue.
    ''' </summary>
    Public values As New List(Of keyframe)
    ''' <summary>
    ''' The value last set, with or without a time.
    ''' </summary>
    Public value As Integer
    Public track As Boolean
    Public shadowTrack As Boolean
    Public overrideEnabled As Boolean
    Public paletteID As Guid
    ''' <summary>
    ''' Stamped by every setValue from one counter shared by all entries, so the larger age is the
    ''' later value. GroupManagement keeps the newer of two values by it.
    ''' </summary>
    Public age As Long

    Private Shared ageCounter As Long

    Public Sub New(ByVal type As Integer)
        Me.type = type
    End Sub

    ''' <summary>
    ''' A single value: the keys are replaced by one key at time 0, so getValueAtTime gives v at any
    ''' time, and a recorded cue shifts that key to its own time (GroupManagement.createTrackingData).
    ''' A lone key keeps its id.
    ''' </summary>
    Public Sub setValue(ByVal v As Integer)
        Dim k As keyframe
        If values.Count = 1 Then k = values(0) Else k.id = Guid.NewGuid
        values.Clear()
        k.time = 0
        k.value = v
        values.Add(k)
        value = v
        age = Threading.Interlocked.Increment(ageCounter)
    End Sub

    ''' <summary>
    ''' Sets the key at exactly this time, or adds one there. A time of -1 is a value with no time:
    ''' every key takes it where it stands (a cue's key stays at the cue's time), so getValueAtTime
    ''' gives v at any time.
    ''' </summary>
    Public Sub setValue(ByVal v As Integer, ByVal time As Double)
        Dim i As Integer = values.FindIndex(Function(k) k.time = time)
        Dim key As keyframe
        If time = -1 Then
            For i = 0 To values.Count - 1
                key = values(i)
                key.value = v
                values(i) = key
            Next
        ElseIf i > -1 Then
            key = values(i)
            key.value = v
            values(i) = key
        Else
            key.time = time
            key.value = v
            key.id = Guid.NewGuid
            values.Add(key)
        End If
        value = v
        age = Threading.Interlocked.Increment(ageCounter)
    End Sub

    ''' <summary>
    ''' Linear between the keys either side of t. Before the first key the first key's value
    ''' holds, and after the last the last's: values set without a time sit at time 0 and are read
    ''' at show times after it, and a cue is read from its start, which may lie before a key
    ''' dragged later. With no keys, the value last set.
    ''' </summary>
    Public Function getValueAtTime(ByVal t As Double) As Integer
        If values.Count = 0 Then Return value
        Dim before, after As keyframe
        Dim hasBefore, hasAfter As Boolean
        For Each k In values
            If k.time <= t AndAlso (Not hasBefore OrElse k.time >= before.time) Then
                before = k
                hasBefore = True
            End If
            If k.time >= t AndAlso (Not hasAfter OrElse k.time < after.time) Then
                after = k
                hasAfter = True
            End If
        Next
        If Not hasBefore Then Return after.value
        If Not hasAfter OrElse after.time = before.time Then Return before.value
        Return CInt(before.value + (after.value - before.value) * (t - before.time) / (after.time - before.time))
    End Function

    Public Sub removeKeyframe(ByVal id As Guid)
        values.RemoveAll(Function(k) k.id = id)
    End Sub

    Public Sub setTime(ByVal id As Guid, ByVal time As Double)
        For i As Integer = 0 To values.Count - 1
            If values(i).id = id Then
                Dim k As keyframe = values(i)
                k.time = time
                values(i) = k
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies everything into target; the target gets its own list of keys.
    ''' </summary>
    Public Sub CopyTo(ByVal target As AttributeData)
        target.type = type
        target.values = New List(Of keyframe)(values)
        target.value = value
        target.track = track
        target.shadowTrack = shadowTrack
        target.overrideEnabled = overrideEnabled
        target.paletteID = paletteID
        target.age = age
    End Sub
End Class
