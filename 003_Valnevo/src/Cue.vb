''' <summary>
''' Represents one timed block in a tree of cues, where each child's start is an offset from its
''' parent and its absolute start is the sum of those offsets up the chain. Each cue carries group
''' data to send, tracking data whose keyframes move with the cue whenever its start changes, effect
''' lists and child cues. Structural edits (addChild, setStartTime, setLength, split, subdivide,
''' collapse) keep children inside their parent by growing or reshaping the parent's length and
''' start. Tree-wide edits and searches recurse into children, and time searches gather leaf cues
''' into sorted lists. Most members lock a per-instance object, and list getters hand out copies
''' rather than the stored lists.
''' </summary>
Public Class Cue
    ''' <summary>
    ''' setCueData and getCueData clone every entry in both directions, so callers never hold the
    ''' stored GroupData objects; removeGroupData is the only other shown method that changes this
    ''' list.
    ''' </summary>
    Private cueData As New List(Of GroupData)  'Data to send to attributes
    ''' <summary>
    ''' Keyframe times here follow the cue's absolute start: setStartTime shifts every key by the
    ''' same amount the cue moves, and updatePaletteValues writes keys at getStartTime().
    ''' </summary>
    Private trackingData As New List(Of GroupData) 'Data to keyframe on attributes
    ''' <summary>
    ''' getEffects returns clones, but setEffects and addEffect store the passed references as they
    ''' are.
    ''' </summary>
    Private effects As New List(Of EffectData)
    ''' <summary>
    ''' updateEffectLength edits entries in this list, not in effects.
    ''' </summary>
    Private effectSnapshot As New List(Of EffectData)
    ''' <summary>
    ''' Kept free of duplicates by setKillEffects, which only adds and never removes.
    ''' </summary>
    Private killEffects As New List(Of Guid)
    ''' <summary>
    ''' Each child's startTime is an offset from this cue's absolute start.
    ''' </summary>
    Private cues As New List(Of Cue) 'Child cues
    Private cueName As String
    Private bTracking As Boolean 'True = keyframe attributes with GroupData
    Private fadeInDuration As Double = 0
    Private fadeOutDuration As Double = 0
    ''' <summary>
    ''' Relative to the parent's absolute start while Parent is set; for a root or a detached cue it
    ''' holds the absolute start, which removeChild and collapse rely on.
    ''' </summary>
    Private startTime As Double
    ''' <summary>
    ''' setLength never stores less than minLength.
    ''' </summary>
    Private cueLength As Double = 1
    ''' <summary>
    ''' Nothing for the root and for cues removed through removeChild or collapse.
    ''' </summary>
    Private Parent As Cue
    Private id As Guid
    ''' <summary>
    ''' Filled by hitTest with the pixel offset of the hit inside this cue and read back by
    ''' getHitPoint.
    ''' </summary>
    Private hit As Point
    Private cueType As cueTypes = cueTypes.Hold
    Private cuePath As String
    Private cueBPM As Double = 120
    Private cueBeatsPerMeasure As Integer = 4
    Private useBeats As Boolean
    ''' <summary>
    ''' Lower bound for setLength and the smallest piece split will leave on either side.
    ''' </summary>
    Public minLength As Double = 0.02
    ''' <summary>
    ''' Starts True; updatePaletteValues sets it when a palette value changes and addChild clears
    ''' it.
    ''' </summary>
    Private requiresRebuild As Boolean = True
    ''' <summary>
    ''' SyncLock is reentrant on the same thread, so locked methods can call other locked members of
    ''' this cue (for example setFadeIn calling getLength) without blocking themselves.
    ''' </summary>
    Private syncObject As New Object
    Public absoluteStartTime As Double
    Public Enum cueTypes
        Hold
        Follow
    End Enum

    ''' <summary>
    ''' Thread-safe access to requiresRebuild.
    ''' </summary>
    Public Property rebuilding As Boolean
        Get
            SyncLock syncObject
                Return requiresRebuild
            End SyncLock
        End Get
        Set(value As Boolean)
            SyncLock syncObject
                requiresRebuild = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Thread-safe flag for beat-based timing; nothing else in this class reads it.
    ''' </summary>
    Public Property beatsEnabled As Boolean
        Get
            SyncLock syncObject
                Return useBeats
            End SyncLock
        End Get
        Set(value As Boolean)
            SyncLock syncObject
                useBeats = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Tempo value, 120 by default.
    ''' </summary>
    Public Property BPM As Double
        Get
            Return cueBPM
        End Get
        Set(value As Double)
            cueBPM = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 4.
    ''' </summary>
    Public Property BeatsPerMeasure As Integer
        Get
            SyncLock (syncObject)
                Return cueBeatsPerMeasure
            End SyncLock
        End Get
        Set(value As Integer)
            SyncLock (syncObject)
                cueBeatsPerMeasure = value
            End SyncLock
        End Set
    End Property

    Public Property path As String
        Get
            SyncLock syncObject
                Return cuePath
            End SyncLock
        End Get
        Set(value As String)
            SyncLock syncObject
                cuePath = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' A new cue has tracking on, a fresh Guid, length 1, start 0 and no parent.
    ''' </summary>
    Public Sub New(strName As String)
        setName(strName)
        setTracking(True)
        id = Guid.NewGuid
    End Sub

    Public Sub setName(strName As String)
        SyncLock syncObject
            cueName = strName
        End SyncLock
    End Sub

    Public Function getName() As String
        SyncLock syncObject
            Return cueName
        End SyncLock
    End Function

    Public Sub setCueType(t As cueTypes)
        SyncLock syncObject
            cueType = t
        End SyncLock
    End Sub

    Public Function getCueType() As cueTypes
        SyncLock (syncObject)
            Return cueType
        End SyncLock
    End Function

    Public Sub setTracking(b As Boolean)
        SyncLock syncObject
            bTracking = b
        End SyncLock
    End Sub

    Public Function getTracking() As Boolean
        SyncLock syncObject
            Return bTracking
        End SyncLock
    End Function

    ''' <summary>
    ''' Every tracking group with this id gets the value for the given attribute type; -1 is passed
    ''' as setValue's time argument, whereas keyframe writes elsewhere in this class pass a real
    ''' time.
    ''' </summary>
    Public Sub setTrackingValue(id As Guid, type As Integer, value As Integer)
        SyncLock syncObject
            For g As Integer = 0 To trackingData.Count - 1
                If trackingData(g).groupID = id Then
                    trackingData(g).attributes.getAttribute(type).setValue(value, -1)
                End If
            Next
        End SyncLock
    End Sub

    Public Function getID() As Guid
        SyncLock syncObject
            Return id
        End SyncLock
    End Function

    Public Sub setID(inID As Guid)
        SyncLock syncObject
            id = inID
        End SyncLock
    End Sub

    ''' <summary>
    ''' Nothing for the root cue.
    ''' </summary>
    Public Function getParent() As Cue
        Return Parent
    End Function

    ''' <summary>
    ''' List.Item throws ArgumentOutOfRangeException for an index outside 0 to getChildCount - 1.
    ''' </summary>
    Public Function getChild(index As Integer) As Cue
        Return cues.Item(index)
    End Function

    ''' <summary>
    ''' Returns clones so callers can change the result without touching the snapshot.
    ''' </summary>
    Public Function getEffectSnapshotData() As List(Of EffectData)
        SyncLock syncObject
            Dim lst As New List(Of EffectData)
            For e As Integer = 0 To effectSnapshot.Count - 1
                lst.Add(effectSnapshot(e).Clone)
            Next
            Return lst
        End SyncLock
    End Function

    Public Function getEffects() As List(Of EffectData)
        SyncLock syncObject
            Dim lst As New List(Of EffectData)
            For Each e As EffectData In effects
                lst.Add(e.Clone)
            Next
            Return lst
        End SyncLock
    End Function

    ''' <summary>
    ''' Replaces the contents but keeps the caller's objects, unlike setCueData and setTrackingData,
    ''' which clone.
    ''' </summary>
    Public Sub setEffects(effectList As List(Of EffectData))
        SyncLock syncObject
            effects.Clear()
            For e As Integer = 0 To effectList.Count - 1
                effects.Add(effectList(e))
            Next
        End SyncLock
    End Sub

    Public Sub setCueData(cData As List(Of GroupData))
        SyncLock syncObject
            cueData.Clear()
            For g As Integer = 0 To cData.Count - 1
                cueData.Add(cData(g).Clone)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Appends each effect name in the subtree to the caller's list once, depth-first: this cue's
    ''' effects, then each child's in list order.
    ''' </summary>
    Public Sub getAllEffects(lst As List(Of String))
        SyncLock syncObject
            For Each e As EffectData In effects
                If Not lst.Contains(e.name) Then
                    lst.Add(e.name)
                End If
            Next
            For Each c As Cue In cues
                c.getAllEffects(lst)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stores the caller's entries without cloning.
    ''' </summary>
    Public Sub setEffectSnapshot(effectData As List(Of EffectData))
        SyncLock syncObject
            effectSnapshot.Clear()
            For g As Integer = 0 To effectData.Count - 1
                effectSnapshot.Add(effectData(g))
            Next
        End SyncLock
    End Sub

    Public Sub setTrackingData(cData As List(Of GroupData))
        SyncLock syncObject
            trackingData.Clear()
            For g As Integer = 0 To cData.Count - 1
                trackingData.Add(cData(g).Clone)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Merges incoming groups by groupID: a matching group takes a keyframe at keyTime for each
    ''' attribute whose incoming track flag is set and becomes tracked itself; an unmatched group is
    ''' appended as a clone. Attributes are paired by index, so both groups must list attributes in
    ''' the same order and the incoming group needs at least as many. Only the first stored group
    ''' with a matching id is updated.
    ''' </summary>
    Public Sub addTrackingKeyframeData(cData As List(Of GroupData), keyTime As Double)
        SyncLock syncObject
            For g As Integer = 0 To cData.Count - 1
                Dim bFound As Boolean = False
                For i As Integer = 0 To trackingData.Count - 1
                    If cData(g).groupID = trackingData(i).groupID Then
                        For attr As Integer = 0 To trackingData(i).attributes.getAttributeCount - 1
                            Dim attrData = trackingData(i).attributes.getAttributeByIndex(attr)
                            Dim sourceAttributeData = cData(g).attributes.getAttributeByIndex(attr)
                            If sourceAttributeData.track Then
                                attrData.track = True
                                attrData.setValue(sourceAttributeData.value, keyTime)
                            End If
                        Next
                        bFound = True
                        Exit For
                    End If
                Next
                If bFound = False Then
                    trackingData.Add(cData(g).Clone)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Checks only this cue's own tracking data, not its children, and stops at the first attribute
    ''' holding more than one entry in values.
    ''' </summary>
    Public Function isUsingMultipleKeyframes() As Boolean
        SyncLock syncObject
            For g As Integer = 0 To trackingData.Count - 1
                For i As Integer = 0 To trackingData(g).attributes.getAttributeCount - 1
                    If trackingData(g).attributes.getAttributeByIndex(i).values.Count > 1 Then
                        Return True
                    End If
                Next
            Next
            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' Only clears the track flag; the attribute's stored keyframes stay in place.
    ''' </summary>
    Public Sub removeTrackingByAttribute(id As Guid, attr As Integer)
        SyncLock syncObject
            For g As Integer = trackingData.Count - 1 To 0 Step -1
                If trackingData(g).groupID = id Then
                    trackingData(g).attributes.getAttribute(attr).track = False
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' For each group with this id, the palette at index is unlinked from attributes in every
    ''' tracking group, not only this one, and then removed; index must be valid in each matching
    ''' group's palette list.
    ''' </summary>
    Public Sub removePaletteByIndex(id As Guid, index As Integer)
        SyncLock syncObject
            For g As Integer = trackingData.Count - 1 To 0 Step -1
                If trackingData(g).groupID = id Then
                    unlinkPalette(trackingData(g).palettes(index))
                    trackingData(g).palettes.RemoveAt(index)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Resets the palette link on every attribute in every tracking group that points at palID.
    ''' </summary>
    Private Sub unlinkPalette(palID As Guid)
        SyncLock syncObject
            For g As Integer = trackingData.Count - 1 To 0 Step -1
                For attr As Integer = 0 To trackingData(g).attributes.getAttributeCount - 1
                    If trackingData(g).attributes.getAttributeByIndex(attr).paletteID = palID Then
                        trackingData(g).attributes.getAttributeByIndex(attr).paletteID = Guid.Empty
                    End If
                Next
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Clears the palette link only on the given attribute of the matching groups; the group's
    ''' palette list is left as is.
    ''' </summary>
    Public Sub unlinkPaletteByAttribute(id As Guid, attr As Integer)
        SyncLock syncObject
            For g As Integer = trackingData.Count - 1 To 0 Step -1
                If trackingData(g).groupID = id Then
                    trackingData(g).attributes.getAttribute(attr).paletteID = Guid.Empty
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Walks backwards so RemoveAt does not shift entries that are still to be checked, and removes
    ''' every entry with this id.
    ''' </summary>
    Public Sub removeTrackingGroup(id As Guid)
        SyncLock syncObject
            If trackingData.Count > 0 Then
                For g As Integer = trackingData.Count - 1 To 0 Step -1
                    If trackingData(g).groupID = id Then
                        trackingData.RemoveAt(g)
                    End If
                Next
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Clears the group from this cue's tracking and cue data and then from every descendant;
    ''' effects that list the group are left unchanged.
    ''' </summary>
    Public Sub removeGroupData(id As Guid)
        SyncLock syncObject
            If trackingData.Count > 0 Then
                For g As Integer = trackingData.Count - 1 To 0 Step -1
                    If trackingData(g).groupID = id Then
                        trackingData.RemoveAt(g)
                    End If
                Next
            End If
            If cueData.Count > 0 Then
                For g As Integer = cueData.Count - 1 To 0 Step -1
                    If cueData(g).groupID = id Then
                        cueData.RemoveAt(g)
                    End If
                Next
            End If
            If cues.Count > 0 Then
                For g As Integer = 0 To cues.Count - 1
                    cues(g).removeGroupData(id)
                Next
            End If
        End SyncLock
    End Sub

    Public Function getCueData() As List(Of GroupData)
        SyncLock syncObject
            Dim tmpData As New List(Of GroupData)
            For g As Integer = 0 To cueData.Count - 1
                tmpData.Add(cueData(g).Clone)
            Next
            Return tmpData
        End SyncLock
    End Function

    Public Function getTrackingData() As List(Of GroupData)
        SyncLock syncObject
            Dim tmpData As New List(Of GroupData)
            For g As Integer = 0 To trackingData.Count - 1
                tmpData.Add(trackingData(g).Clone)
            Next
            Return tmpData
        End SyncLock
    End Function

    ''' <summary>
    ''' time is absolute. Example: start 2, length 4, split at 3.5 gives cueTime 1.5, so this cue
    ''' shrinks to 1.5 with no fade-out and a new cue of length 2.5 starts at 3.5 with the same name
    ''' and type but no data or effects. A time before the start fails the minLength test and shows
    ''' the message; a time at or past the end does nothing. Parent must be set.
    ''' </summary>
    Public Sub split(time As Double)
        SyncLock syncObject
            'Split the cue at the given time
            Dim cueTime As Double = time - getStartTime()
            If cueTime < getLength() Then
                If cueTime > minLength And (getLength() - cueTime) > minLength Then
                    Dim rightCue As New Cue(cueName)
                    rightCue.setLength(getLength() - cueTime)
                    ' The new cue has no parent yet, so this start is absolute; addChild converts
                    ' it to an offset from the parent.
                    rightCue.setStartTime(time)
                    rightCue.setCueType(getCueType)
                    setLength(cueTime)
                    setFadeOut(0)
                    Parent.addChild(rightCue)
                Else
                    MsgBox("This cue is too short to split.", MsgBoxStyle.Exclamation)
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Only acts on a cue without children. Example: start 10, length 4 gives "A" at offset 0 and
    ''' "B" at offset 2, each of length 2. A receives this cue's kill effects, data, snapshot,
    ''' effect references, tracking data and fade-in; B receives only the fade-in and type.
    ''' </summary>
    Public Sub subdivide()
        SyncLock syncObject
            'Create two new cues
            If cues.Count = 0 Then
                Dim leftCue As New Cue(cueName & " A")
                leftCue.setLength(cueLength / 2)
                ' The start is set before the tracking data is copied, so no keyframes are
                ' shifted; addChild then sees no movement, and the copied keys keep their times.
                leftCue.setStartTime(getStartTime())
                leftCue.setKillEffects(killEffects)
                leftCue.setCueData(cueData)
                leftCue.setEffectSnapshot(effectSnapshot)
                For Each e As EffectData In effects
                    leftCue.addEffect(e)
                Next
                leftCue.setTracking(bTracking)
                leftCue.setTrackingData(trackingData)
                leftCue.setFadeIn(fadeInDuration)
                leftCue.setCueType(cueType)

                'Second new cue
                Dim rightCue As New Cue(cueName & " B")
                rightCue.setLength(cueLength / 2)
                rightCue.setFadeIn(fadeInDuration)
                rightCue.setCueType(cueType)
                rightCue.setStartTime(getStartTime() + cueLength / 2)

                addChild(leftCue)
                addChild(rightCue)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Lifts every child into Parent, keeping each child's absolute start, and then removes this
    ''' cue. Does nothing on a root or a cue without children.
    ''' </summary>
    Public Sub collapse()
        If Not IsNothing(Parent) And cues.Count > 0 Then
            For c As Integer = 0 To cues.Count - 1
                ' Stores the absolute start before Parent is cleared, so addChild on the new
                ' parent reads the same absolute time and turns it into the right offset.
                cues(c).startTime = cues(c).getStartTime()
                cues(c).Parent = Nothing
                Parent.addChild(cues(c))
            Next
            Parent.removeChildByID(id)
        End If
    End Sub

    ''' <summary>
    ''' Parent must be set. The cue becomes a sibling of its current parent and keeps its absolute
    ''' start, because removeChild stores the absolute time and addChild converts it again.
    ''' </summary>
    Public Sub moveToParentLevel()
        If Not IsNothing(Parent.Parent) Then
            Dim d As Double = Parent.getLength
            ' Kept in a local because removeChildByID clears this cue's Parent before the
            ' grandparent is needed.
            Dim newLevel As Cue = Parent
            Parent.removeChildByID(id)
            newLevel.Parent.addChild(Me)
        End If
    End Sub

    ''' <summary>
    ''' Walks the siblings from last to first, skips any in selected, and moves this cue under the
    ''' first whose span from start to start plus length covers this cue's absolute start. At most
    ''' one move happens.
    ''' </summary>
    Public Sub moveToChildLevel(selected As List(Of Cue))
        If Parent.getChildCount > 0 Then
            For i As Integer = Parent.getChildCount - 1 To 0 Step -1
                Dim changeCue As Cue = Parent.getChild(i)
                If Not selected.Contains(changeCue) Then
                    If changeCue.getStartTime() <= getStartTime() And changeCue.getStartTime() + changeCue.getLength >= getStartTime() Then
                        Parent.removeChildByID(id)
                        changeCue.addChild(Me)
                        Exit Sub
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' time is an offset from the parent (absolute for a root) and is raised to 0 if negative. All
    ''' tracking keyframes shift by the same amount the absolute start moves. Example: parent at 10,
    ''' child at offset 2, setStartTime(5): oldTime 12, delta 12 - 15 = -3, so each key moves 3
    ''' later.
    ''' </summary>
    Public Sub setStartTime(time As Double, Optional fromAddChild As Boolean = False)
        Dim parentStart As Double = 0

        If Not IsNothing(Parent) Then
            parentStart = Parent.getStartTime
        End If

        'Apply minimum start time
        If time < 0 Then
            time = 0
        End If

        If Not IsNothing(Parent) Then
            SyncLock syncObject
                ' With fromAddChild the stored value is used as the old start: when addChild calls
                ' this, that value is still the absolute start from before attachment, so delta
                ' comes out 0 and the keys stay put.
                Dim oldTime As Double = getStartTime(fromAddChild)
                Dim delta As Double = oldTime - (time + parentStart)
                For g As Integer = 0 To trackingData.Count - 1
                    For a As Integer = 0 To trackingData(g).attributes.getAttributeCount - 1
                        Dim attr As AttributeData = trackingData(g).attributes.getAttributeByIndex(a)
                        For i As Integer = 0 To attr.values.Count - 1
                            Dim val As AttributeData.keyframe = attr.values(i)
                            val.time -= delta
                            attr.values(i) = val
                        Next
                    Next
                Next
            End SyncLock
            startTime = time

            ' If the child now ends past the parent's end, the parent is lengthened to the child's
            ' relative end.
            If cueLength + getStartTime() > Parent.getStartTime + Parent.getLength Then
                Parent.setLength(startTime + cueLength)
            End If

            ' Moves the parent earlier by the overshoot, widens it by the same amount and pins
            ' this cue to the parent's start.
            If startTime < 0 Then
                'Get less negative
                Parent.setStartTime(Parent.getStartTime + startTime)
                Parent.setLength(Parent.getLength - startTime)
                startTime = 0
            End If
        Else
            'Root cue
            SyncLock syncObject
                ' Root branch: delta is the current absolute start minus the new one, applied to
                ' every key the same way as above.
                Dim delta As Double = getStartTime - time
                For g As Integer = 0 To trackingData.Count - 1
                    For a As Integer = 0 To trackingData(g).attributes.getAttributeCount - 1
                        Dim attr As AttributeData = trackingData(g).attributes.getAttributeByIndex(a)
                        For i As Integer = 0 To attr.values.Count - 1
                            Dim val As AttributeData.keyframe = attr.values(i)
                            val.time -= delta
                            attr.values(i) = val
                        Next
                    Next
                Next
            End SyncLock
            startTime = time
        End If
    End Sub

    ''' <summary>
    ''' With returnLowest the stored value is returned; otherwise offsets are summed up the chain.
    ''' Example: root 0, child 10, grandchild 2 returns 12.
    ''' </summary>
    Public Function getStartTime(Optional returnLowest As Boolean = False) As Double
        SyncLock syncObject
            Return returnStartTime(returnLowest)
        End SyncLock
    End Function

    ''' <summary>
    ''' Walks the Parent chain through the private method, so parents' locks are not taken on the
    ''' way up.
    ''' </summary>
    Private Function returnStartTime(returnLowest As Boolean) As Double
        If returnLowest Then
            Return startTime
        Else
            If Not IsNothing(Parent) Then
                Return startTime + Parent.returnStartTime(False)
            End If
            Return startTime
        End If
    End Function

    ''' <summary>
    ''' Clamps to minLength. When this cue is the last child in its parent's list (list order, not
    ''' time order), the parent's length becomes this cue's relative end, which can shrink the
    ''' parent as well as grow it. Example: offset 3, length 2 sets the parent to 5. Fades longer
    ''' than the new length are cut to it.
    ''' </summary>
    Public Sub setLength(length As Double)
        SyncLock syncObject
            If length < minLength Then
                length = minLength
            End If
            cueLength = length
        End SyncLock
        If Not Parent Is Nothing Then
            If Parent.getChild(Parent.getChildCount - 1).getID = id Then
                Parent.setLength(getLength() + startTime)
            End If
        End If

        SyncLock syncObject
            If cueLength < fadeInDuration Then
                fadeInDuration = cueLength
            End If
            If cueLength < fadeOutDuration Then
                fadeOutDuration = cueLength
            End If
        End SyncLock
    End Sub

    Public Function getLength() As Double
        SyncLock syncObject
            Return cueLength
        End SyncLock
    End Function

    ''' <summary>
    ''' Keeps the fade between 0 and the cue length; with length 2, setFadeIn(3) stores 2.
    ''' </summary>
    Public Sub setFadeIn(length As Double)
        SyncLock syncObject
            If length < 0 Then
                length = 0
            End If
            If length > getLength() Then
                length = getLength()
            End If
            fadeInDuration = length
        End SyncLock
    End Sub

    ''' <summary>
    ''' Also resets a negative stored value to 0 before returning it.
    ''' </summary>
    Public Function getFadeIn() As Double
        SyncLock syncObject
            If fadeInDuration < 0 Then
                fadeInDuration = 0
            End If
            Return fadeInDuration
        End SyncLock
    End Function

    ''' <summary>
    ''' Same clamping as setFadeIn, against the current length.
    ''' </summary>
    Public Sub setFadeOut(length As Double)
        SyncLock syncObject
            If length < 0 Then
                length = 0
            End If
            If length > getLength() Then
                length = getLength()
            End If
            fadeOutDuration = length
        End SyncLock
    End Sub

    Public Function getFadeOut() As Double
        SyncLock syncObject
            Return fadeOutDuration
        End SyncLock
    End Function

    Public Function getHitPoint() As Point
        Return hit
    End Function

    ''' <summary>
    ''' The copy gets a new id and no parent, so its start is stored as this cue's absolute start.
    ''' Each child clone's own start is likewise absolute, and addChild turns it back into the same
    ''' offset under the copy.
    ''' </summary>
    Public Function clone() As Cue
        SyncLock syncObject
            Dim newCue As New Cue(getName)
            newCue.setLength(getLength)
            ' The copy still has no tracking data at this point, so setting its start shifts no
            ' keyframes; the keys copied next keep their times.
            newCue.setStartTime(getStartTime)
            newCue.setFadeIn(getFadeIn)
            newCue.setFadeOut(getFadeOut)
            newCue.setTrackingData(getTrackingData)
            newCue.setCueData(getCueData)
            Dim effectList As List(Of EffectData) = getEffects()
            Dim nEffects As New List(Of EffectData)
            If Not IsNothing(effectList) Then
                For Each e As EffectData In effectList
                    Dim tmp As New EffectData
                    ' The list is new, but the uiElement objects in it are the same ones the
                    ' source effect holds.
                    tmp.controls = New List(Of EffectUI.uiElement)
                    For Each ui As EffectUI.uiElement In e.controls
                        tmp.controls.Add(ui)
                    Next
                    tmp.effectColor = e.effectColor
                    tmp.id = e.id
                    tmp.keyframes = New List(Of effectKeyframe)
                    For Each key As effectKeyframe In e.keyframes
                        Dim k As New effectKeyframe
                        k.bounds = key.bounds
                        k.controls = New List(Of EffectUI.uiElement)
                        For Each ui As EffectUI.uiElement In key.controls
                            k.controls.Add(ui)
                        Next
                        k.keyTime = key.keyTime
                        tmp.keyframes.Add(k)
                    Next
                    tmp.length = e.length
                    tmp.name = e.name
                    ' Copied as is, so the effect still refers to whatever cue the source effect
                    ' referred to.
                    tmp.parentCue = e.parentCue
                    ' Every copied effect takes the copy's absolute start rather than the source
                    ' effect's start.
                    tmp.start = newCue.getStartTime
                    tmp.aggregationType = e.aggregationType
                    tmp.aggregationValue = e.aggregationValue
                    tmp.fadeIn = e.fadeIn
                    tmp.fadeOut = e.fadeOut
                    tmp.playbackMode = e.playbackMode
                    tmp.useKeyframes = e.useKeyframes
                    tmp.originalGroups = New List(Of Guid)
                    For Each originalGroupID As Guid In e.originalGroups
                        tmp.originalGroups.Add(originalGroupID)
                    Next
                    tmp.subGroups = New List(Of Guid)
                    For Each fakeGroupID As Guid In e.subGroups
                        tmp.subGroups.Add(fakeGroupID)
                    Next
                    nEffects.Add(tmp)
                Next
            End If
            If Not IsNothing(nEffects) Then
                For g As Integer = 0 To effectList.Count - 1
                    newCue.addEffect(nEffects(g))
                Next
            End If
            ' Copies the kill list, and setKillEffects merges it into the copy's empty list.
            Dim killEff As List(Of Guid) = getKillEffects()
            Dim nKill As New List(Of Guid)
            For g As Integer = 0 To killEff.Count - 1
                nKill.Add(killEff(g))
            Next
            newCue.setKillEffects(nKill)
            newCue.setCueType(getCueType)
            Dim childCount As Integer = getChildCount()
            If childCount > 0 Then
                For i As Integer = 0 To childCount - 1
                    newCue.addChild(cues(i).clone)
                Next
            End If
            Return newCue
        End SyncLock
    End Function

    ''' <summary>
    ''' level is tree depth (root 0). A cue at that depth reports a hit when time lies strictly
    ''' inside its absolute span, so a time exactly on a boundary hits nothing. Example: start 2,
    ''' pixelsPerSecond 100, time 2.35 gives localX 35. Otherwise children are searched from last to
    ''' first, and the first hit wins.
    ''' </summary>
    Public Function hitTest(level As Integer, time As Double, localY As Integer, pixelsPerSecond As Double) As Cue
        SyncLock syncObject
            If level = getLevel Then
                If time > getStartTime() And time < getStartTime() + cueLength Then
                    Dim localX As Integer
                    localX = CInt(pixelsPerSecond * (time - getStartTime()))
                    hit = New Point(localX, localY)
                    Return Me
                End If
            Else
                For i As Integer = cues.Count - 1 To 0 Step -1
                    Dim c As Cue = cues(i).hitTest(level, time, localY, pixelsPerSecond)
                    If Not IsNothing(c) Then
                        Return c
                    End If
                Next
            End If
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' Counts ancestors: a root returns 0 and its child 1.
    ''' </summary>
    Public Function getLevel(Optional i As Integer = 0) As Integer
        If Not Parent Is Nothing Then
            i = Parent.getLevel(i) + 1
            Return i
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Collects leaf cues whose absolute start is at or before time, in ascending start order. Ends
    ''' are not checked, and a subtree is skipped when its own cue starts after time.
    ''' </summary>
    Public Sub getCueAtTime(time As Double, cueList As List(Of Cue))
        findCueAtTime(time, cueList)
    End Sub

    Private Sub findCueAtTime(time As Double, cueList As List(Of Cue))
        SyncLock syncObject
            If time >= getStartTime() Then
                If cues.Count = 0 Then
                    If cueList.Count = 0 Then
                        cueList.Add(Me)
                        Exit Sub
                    Else
                        ' Finds the last entry that starts earlier and inserts after it. Example:
                        ' starts [1, 4] with a new 3 gives index 0, insert at 1, result [1, 3, 4];
                        ' an equal start goes in front of the existing equal entry.
                        Dim index As Integer = -1
                        For c As Integer = 0 To cueList.Count - 1
                            If getStartTime() > cueList(c).getStartTime() Then
                                index = c
                            End If
                        Next
                        If index = -1 Then
                            cueList.Insert(0, Me)
                        Else
                            cueList.Insert(index + 1, Me)
                        End If
                        Exit Sub
                    End If
                Else
                    For c As Integer = 0 To cues.Count - 1
                        cues(c).getCueAtTime(time, cueList)
                    Next
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stores the reference, not a copy.
    ''' </summary>
    Public Sub addEffect(e As EffectData)
        SyncLock syncObject
            effects.Add(e)
        End SyncLock
    End Sub

    Public Sub clearEffects()
        SyncLock syncObject
            effects.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Every effect with this id gets the length. The entry is read, changed and written back; if
    ''' EffectData is a value type, the write-back is what stores the change.
    ''' </summary>
    Public Sub setEffectLength(id As Guid, length As Double)
        SyncLock syncObject
            For i As Integer = 0 To effects.Count - 1
                If effects(i).id = id Then
                    Dim e As EffectData = effects(i)
                    e.length = length
                    effects(i) = e
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Throws ArgumentOutOfRangeException for an index outside the effect list.
    ''' </summary>
    Public Sub removeEffect(index As Integer)
        SyncLock (syncObject)
            effects.RemoveAt(index)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Adds only ids not already present; existing entries are kept.
    ''' </summary>
    Public Sub setKillEffects(lst As List(Of Guid))
        SyncLock (syncObject)
            For i As Integer = 0 To lst.Count - 1
                If Not killEffects.Contains(lst(i)) Then
                    killEffects.Add(lst(i))
                End If
            Next
        End SyncLock
    End Sub

    Public Function getKillEffects() As List(Of Guid)
        SyncLock syncObject
            Dim lst As New List(Of Guid)
            For Each g As Guid In killEffects
                lst.Add(g)
            Next
            Return lst
        End SyncLock
    End Function

    ''' <summary>
    ''' Inserts first and then removes the original, whose index has moved up by one if the insert
    ''' was at or before it. Example: [a, b, c] moving 2 to 0 gives [c, a, b, c], then removal at 3
    ''' gives [c, a, b]. Moving 0 to 2 gives [a, b, a, c], then removal at 0 gives [b, a, c].
    ''' </summary>
    Public Sub moveEffect(currentIndex As Integer, newIndex As Integer)
        SyncLock (syncObject)
            effects.Insert(newIndex, effects(currentIndex))
            If currentIndex >= newIndex Then
                effects.RemoveAt(currentIndex + 1)
            Else
                effects.RemoveAt(currentIndex)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Updates only the first snapshot entry with this id in each cue, then repeats this for every
    ''' descendant.
    ''' </summary>
    Public Sub updateEffectLength(e As Guid, length As Double, start As Double, fadeInTime As Double, fadeOutTime As Double)
        SyncLock syncObject
            For g As Integer = 0 To effectSnapshot.Count - 1
                If effectSnapshot(g).id = e Then
                    Dim ef As EffectData = effectSnapshot(g)
                    ef.length = length
                    ef.start = start
                    ef.fadeOutTime = fadeOutTime
                    ef.fadeInTime = fadeInTime
                    effectSnapshot(g) = ef
                    Exit For
                End If
            Next
            For Each c As Cue In cues
                c.updateEffectLength(e, length, start, fadeInTime, fadeOutTime)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' The same two list objects are assigned to every matching effect in the subtree, so later
    ''' changes to them show up in all of those effects.
    ''' </summary>
    Public Sub updateEffectGroups(e As Guid, parentGroups As List(Of Guid), groups As List(Of Guid))
        SyncLock syncObject
            For g As Integer = 0 To effects.Count - 1
                If effects(g).id = e Then
                    Dim ef As EffectData = effects(g)
                    ef.originalGroups = parentGroups
                    ef.subGroups = groups
                    effects(g) = ef
                End If
            Next
            For Each c As Cue In cues
                c.updateEffectGroups(e, parentGroups, groups)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Updates the first matching effect in each cue and then every descendant.
    ''' </summary>
    Public Sub updateEffectSettings(e As Guid, bIn As Boolean, bOut As Boolean, bKeys As Boolean, aggregationType As Effect.AggregationTypes, aggregationValue As Integer, playbackMode As Effect.PlaybackModes)
        SyncLock syncObject
            For g As Integer = 0 To effects.Count - 1
                If effects(g).id = e Then
                    Dim ef As EffectData = effects(g)
                    ef.fadeIn = bIn
                    ef.fadeOut = bOut
                    ef.useKeyframes = bKeys
                    ef.aggregationType = aggregationType
                    ef.aggregationValue = aggregationValue
                    ef.playbackMode = playbackMode
                    effects(g) = ef
                    Exit For
                End If
            Next
            For Each c As Cue In cues
                c.updateEffectSettings(e, bIn, bOut, bKeys, aggregationType, aggregationValue, playbackMode)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each cue looks up the effect's index in its own list and swaps it with the next one; nothing
    ''' happens when the effect is missing or already last. The lock is not taken here.
    ''' </summary>
    Public Sub moveEffectDown(effectId As Guid)
        Dim index As Integer = -1
        For g As Integer = 0 To effects.Count - 1
            If effects(g).id = effectId Then
                index = g
                Exit For
            End If
        Next
        If index < effects.Count - 1 And index > -1 Then
            Dim e As EffectData = effects(index)
            effects.RemoveAt(index)
            effects.Insert(index + 1, e)
        End If
        For Each c As Cue In cues
            c.moveEffectDown(effectId)
        Next
    End Sub

    ''' <summary>
    ''' Mirror of moveEffectDown: moves the effect one place earlier and does nothing when it is
    ''' missing or already first.
    ''' </summary>
    Public Sub moveEffectUp(effectId As Guid)
        Dim index As Integer = -1
        For g As Integer = 0 To effects.Count - 1
            If effects(g).id = effectId Then
                index = g
                Exit For
            End If
        Next
        If index > 0 Then
            Dim e As EffectData = effects(index)
            effects.RemoveAt(index)
            effects.Insert(index - 1, e)
        End If
        For Each c As Cue In cues
            c.moveEffectUp(effectId)
        Next
    End Sub

    ''' <summary>
    ''' Linked attributes take the palette's value as a keyframe at this cue's absolute start. A
    ''' negative result drops the link instead.
    ''' </summary>
    Public Sub updatePaletteValues(pal As palette)
        SyncLock syncObject
            For Each td As GroupData In trackingData
                For g As Integer = 0 To td.attributes.getAttributeCount - 1
                    If td.attributes.getAttributeByIndex(g).paletteID = pal.ID Then
                        Dim v As Integer = pal.findValueByID(td.groupID, td.attributes.getAttributeByIndex(g).type)
                        If v > -1 Then
                            td.attributes.getAttributeByIndex(g).setValue(v, getStartTime())
                            rebuilding = True
                        Else
                            td.attributes.getAttributeByIndex(g).paletteID = Guid.Empty
                        End If
                    End If
                Next
            Next
            ' Descendants are updated too, each writing keys at its own absolute start.
            For Each c As Cue In cues
                c.updatePaletteValues(pal)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads the child's absolute start before attaching it, then stores it as an offset from this
    ''' cue. Parent must be set before setStartTime so the parent branch runs. Example: this cue at
    ''' 10, length 4, child at 13 with length 3: offset 3, end 6 &gt; 4, so this cue grows to 6.
    ''' </summary>
    Public Sub addChild(c As Cue)
        SyncLock syncObject
            Dim currentTime As Double = c.getStartTime
            c.Parent = Me
            cues.Add(c)
            c.setStartTime(currentTime - getStartTime, True)
            rebuilding = False
            If cueLength + startTime < c.getStartTime(True) + c.getLength Then
                setLength(c.getStartTime(True) + c.getLength)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The new cue keeps offset 0 and length 1, and this cue's length is not adjusted.
    ''' </summary>
    Public Sub insertChild(name As String, index As Integer)
        SyncLock syncObject
            Dim c As New Cue(name)
            c.Parent = Me
            cues.Insert(index, c)
        End SyncLock
    End Sub

    Public Sub removeChild(index As Integer)
        SyncLock syncObject
            ' The absolute start is kept as the cue's own start once it has no parent.
            cues(index).startTime = cues(index).getStartTime()
            cues(index).Parent = Nothing
            cues.RemoveAt(index)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Empties the whole subtree from the bottom up.
    ''' </summary>
    Public Sub removeChildren()
        SyncLock syncObject
            For i As Integer = cues.Count - 1 To 0 Step -1
                cues(i).removeChildren()
                cues.RemoveAt(i)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sorts by absolute start; this matters for setLength, which uses the last child in list order
    ''' to size the parent.
    ''' </summary>
    Public Sub sortChildrenByTime()
        SyncLock (syncObject)
            cues.Sort(Function(elementA As Cue, elementB As Cue) elementA.getStartTime().CompareTo(elementB.getStartTime()))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Direct children only.
    ''' </summary>
    Public Function getChildrenGUIDS() As List(Of Guid)
        SyncLock (syncObject)
            Dim lst As New List(Of Guid)
            For i As Integer = 0 To cues.Count - 1
                lst.Add(cues(i).id)
            Next
            Return lst
        End SyncLock
    End Function

    ''' <summary>
    ''' Drops only the direct children, without recursing as removeChildren does.
    ''' </summary>
    Public Sub clearChildren()
        SyncLock (syncObject)
            cues.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Depth-first search. A match among direct children ends the search here; a match deeper down
    ''' returns only from that child's call, so the loop goes on through the remaining siblings.
    ''' Exceptions are logged and not rethrown.
    ''' </summary>
    Public Sub removeChildByID(id As Guid)
        SyncLock syncObject
            Try
                For i As Integer = 0 To cues.Count - 1
                    If cues(i).getID = id Then
                        removeChild(i)
                        Exit Sub
                    End If
                    cues(i).removeChildByID(id)
                Next
            Catch ex As Exception
                Log.logError(ex.Message, ex.StackTrace)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Pre-order search: this cue first, then each child's subtree in list order.
    ''' </summary>
    Public Function findByID(findId As Guid) As Cue
        SyncLock syncObject
            If id = findId Then
                Return Me
            End If

            For i As Integer = 0 To cues.Count - 1
                Dim c As Cue = cues(i).findByID(findId)
                If Not IsNothing(c) Then
                    Return c
                End If
            Next
            Return Nothing
        End SyncLock
    End Function

    Public Function getChildCount() As Integer
        SyncLock (syncObject)
            Return cues.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Collects leaf cues whose absolute start is strictly after time, in ascending start order,
    ''' using the same insertion rule as getCueAtTime. No subtree is skipped here.
    ''' </summary>
    Public Sub getNextCue(time As Double, cueList As List(Of Cue))
        findNextCue(time, cueList)
    End Sub

    ''' <summary>
    ''' Collects leaf cues whose absolute start is strictly before time, nearest first.
    ''' </summary>
    Public Sub getPreviousCue(time As Double, cueList As List(Of Cue))
        findPreviousCue(time, cueList)
    End Sub

    Private Sub findNextCue(time As Double, cueList As List(Of Cue))
        SyncLock syncObject
            If cues.Count = 0 Then
                If time < getStartTime() Then
                    If cueList.Count = 0 Then
                        cueList.Add(Me)
                        Exit Sub
                    Else
                        Dim index As Integer = -1
                        For c As Integer = 0 To cueList.Count - 1
                            If getStartTime() > cueList(c).getStartTime() Then
                                index = c
                            End If
                        Next
                        If index = -1 Then
                            cueList.Insert(0, Me)
                        Else
                            cueList.Insert(index + 1, Me)
                        End If
                        Exit Sub
                    End If
                End If
            Else
                For c As Integer = 0 To cues.Count - 1
                    cues(c).getNextCue(time, cueList)
                Next
            End If
        End SyncLock
    End Sub

    Private Sub findPreviousCue(time As Double, cueList As List(Of Cue))
        SyncLock syncObject
            If cues.Count = 0 Then
                If time > getStartTime() Then
                    If cueList.Count = 0 Then
                        cueList.Add(Me)
                        Exit Sub
                    Else
                        ' Finds the last entry that starts later and inserts after it, which keeps
                        ' the list descending. Example: [5, 2] with a new 3 gives index 0, insert
                        ' at 1, result [5, 3, 2].
                        Dim index As Integer = -1
                        For c As Integer = 0 To cueList.Count - 1
                            If getStartTime() < cueList(c).getStartTime() Then
                                index = c
                            End If
                        Next
                        If index = -1 Then
                            cueList.Insert(0, Me)
                        Else
                            cueList.Insert(index + 1, Me)
                        End If
                    End If
                End If
            Else
                For c As Integer = 0 To cues.Count - 1
                    cues(c).getPreviousCue(time, cueList)
                Next
            End If
        End SyncLock
    End Sub
End Class
