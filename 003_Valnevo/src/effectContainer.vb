' Keeps the ordered list of running lighting effects for one show and is the single place where
' they are created, edited, evaluated and removed. Effects come from effect files (step, node or
' Python types, chosen by extension and first tag), from saved cue data, or ready-built, and every
' change to the list or its members is made under one lock. Callers address effects by their Guid,
' and most accessors scan the list for the first match and return a neutral default when none
' exists. Process drives the effects each tick, and getEffectModifier merges the results of all
' effects covering a fixture in list order. Structural changes raise EffectsListChanged so
' listeners can refresh.
Imports System.Drawing, System.Xml, System.IO

Public Class effectContainer
    ''' <summary>
    ''' Bundles a UI control type and its numeric value with the node pin it belongs to.
    ''' </summary>
    Public Structure EffectInput
        Public type As EffectUI.uiType
        Public value As Double
        Public pin As NodePin
    End Structure

    ''' <summary>
    ''' List order matters: Process runs effects in this order, and getEffectModifier combines their
    ''' results in this order, so moving an effect up or down can change the merged output.
    ''' </summary>
    Dim effectList As New List(Of Effect)
    ''' <summary>
    ''' Starts at 1 and is pushed only to effects loaded from a cue when setFadeAmount is called.
    ''' </summary>
    Dim fadeAmount As Double = 1
    ''' <summary>
    ''' Set while removeEffectFromGroup edits group membership so that Process skips its pass;
    ''' Process reads it before taking the lock.
    ''' </summary>
    Dim bEnding As Boolean
    Dim showManager As ShowData

    Public Event EffectsListChanged()
    ''' <summary>
    ''' Shared, so every effectContainer instance serialises on this one lock, not only its own
    ''' list.
    ''' </summary>
    Private Shared syncObject As New Object

    Public Sub New(sm As ShowData)
        showManager = sm
    End Sub

    ''' <summary>
    ''' Leaf IDs are gathered outside the lock, then the same two list instances are assigned to
    ''' every effect with this id. fixtureCount becomes the leaf count: two groups of 3 fixtures
    ''' that share one fixture give 5, since getGUIDs skips duplicates.
    ''' </summary>
    Public Sub setEffectGroups(ByVal effectId As Guid, ByVal affectedGroups As List(Of Group))
        Dim groupGUIDs As New List(Of Guid)
        Dim parentGUIDs As New List(Of Guid)
        For i = 0 To affectedGroups.Count - 1
            parentGUIDs.Add(affectedGroups(i).getID())
            getGUIDs(affectedGroups(i), groupGUIDs)
        Next
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectId Then
                    effectList(i).parentGroups = parentGUIDs
                    effectList(i).groups = groupGUIDs
                    effectList(i).fixtureCount = groupGUIDs.Count
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Swaps the effect with the next one in the list; the effect already at the end stays where it
    ''' is. No change event is raised.
    ''' </summary>
    Public Sub moveEffectDown(effectId As Guid)
        Dim index As Integer
        SyncLock syncObject
        For i = 0 To effectList.Count - 1
            If effectList(i).id = effectId Then
                index = i
                Exit For
            End If
        Next
        If index < effectList.Count - 1 Then
            Dim ef As Effect = effectList(index)
            effectList.RemoveAt(index)
            effectList.Insert(index + 1, ef)
        End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Swaps the effect with the previous one; the first effect stays where it is. No change event
    ''' is raised.
    ''' </summary>
    Public Sub moveEffectUp(effectId As Guid)
        Dim index As Integer
        SyncLock syncObject
        For i = 0 To effectList.Count - 1
            If effectList(i).id = effectId Then
                index = i
                Exit For
            End If
        Next
        If index > 0 Then
            Dim ef As Effect = effectList(index)
            effectList.RemoveAt(index)
            effectList.Insert(index - 1, ef)
        End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds an effect from a file path relative to the app data folder. The path is expected to
    ''' start with the eight characters of "Effects\", which are cut off to form the stored file
    ''' name, so "Effects\chase.xml" is stored as "chase.xml".
    ''' </summary>
    Public Sub addEffect(ByVal affectedGroups As List(Of Group), ByVal path As String, ByVal name As String)
        Dim ef As Effect
        Dim groupGUIDS As New List(Of Guid)
        Dim parentGUIDs As New List(Of Guid)
        For i = 0 To affectedGroups.Count - 1
            parentGUIDs.Add(affectedGroups(i).getID())
            getGUIDs(affectedGroups(i), groupGUIDS)
        Next

        ' Assumes path is at least this long; a shorter path makes Substring throw.
        Dim base As Integer = "Effects\".Length
        Dim sName As String = path.Substring(base, path.Length - base)

        ' Any path containing ".xml" is a node or step effect; all other paths are read as Python
        ' source.
        If path.Contains(".xml") Then 'native valnevo effect
            ' Splitting on carriage return alone leaves line feeds in the pieces, but the tag
            ' checks below use Contains, so that does not matter.
            Dim lines() As String = My.Computer.FileSystem.ReadAllText(Common.App_Data & path).Split(ControlChars.Cr)
            Dim bStepEffect As Boolean = False
            ' Only the first line that holds a "<" decides the type: if that line contains
            ' "<stepEffect>" it is a step effect, and otherwise it is a node effect, even if a
            ' later line would have matched.
            For i = 0 To lines.Count - 1
                If lines(i).Contains("<") Then
                    If Not lines(i).Contains("<stepEffect>") Then
                        Exit For
                    Else
                        bStepEffect = True
                        Exit For
                    End If
                End If
            Next
            If bStepEffect Then
                Dim sEC As New StepEffectCore
                sEC.Load(path)
                ef = New StepEffect(groupGUIDS, parentGUIDs, sName, sEC, name, showManager, Guid.NewGuid)
            Else
                Dim node As New EffectNodeContainer(showManager)
                node.loadNodes(path)
                ef = New NodeEffect(groupGUIDS, parentGUIDs, sName, node, name, showManager.AudioIn, showManager, Guid.NewGuid)
            End If
        Else 'old python effects
            Dim pyCode As String = My.Computer.FileSystem.ReadAllText(Common.App_Data & path)
            ef = New PythonEffect(groupGUIDS, parentGUIDs, sName, pyCode, name, showManager.AudioIn, showManager, Guid.NewGuid)
        End If
        ' The file reading and effect construction above happen outside the lock; only the list
        ' insert needs it. The event is raised after the lock is released.
        SyncLock syncObject
            effectList.Add(ef)
        End SyncLock
        RaiseEvent EffectsListChanged()
    End Sub

    Public Sub addEffect(ef As Effect)
        SyncLock syncObject
            effectList.Add(ef)
        End SyncLock
        RaiseEvent EffectsListChanged()
    End Sub

    ''' <summary>
    ''' Reconciles the live list with the effect data of the current cue: effects that came from a
    ''' cue and whose id is not in el are ended and removed. Effects added by hand (fromCue false)
    ''' are never touched here.
    ''' </summary>
    Public Sub ClearDeadEffects(el As List(Of EffectData))
        SyncLock syncObject
            ' Walks backwards so that RemoveAt does not shift effects that have not been visited
            ' yet.
            For i = effectList.Count - 1 To 0 Step -1
                Dim found As Boolean = False
                For v = 0 To el.Count - 1
                    If el(v).id = effectList(i).id Then
                        found = True
                    End If
                Next
                If Not found And effectList(i).fromCue Then
                    effectList(i).endEffect()
                    effectList.RemoveAt(i)
                    ' Raised once per removed effect and while the lock is still held, so handlers
                    ' run inside the lock.
                    RaiseEvent EffectsListChanged()
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Pushes the same time value to every effect, in list order.
    ''' </summary>
    Public Sub updateTime(t As Double)
        SyncLock syncObject
            For Each e In effectList
                e.setTime(t)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Assigns the timing to every effect with this id rather than stopping at the first match.
    ''' </summary>
    Public Sub updateEffectTimeForID(id As Guid, ByVal length As Double, start As Double, fadeInTime As Double, fadeOutTime As Double)
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = id Then
                    effectList(i).effectStart = start
                    effectList(i).effectDuration = length
                    effectList(i).fadeInTime = fadeInTime
                    effectList(i).fadeOutTime = fadeOutTime
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Rebuilds an effect from saved cue data. If an effect with the same id already exists the
    ''' call returns at once, with no change and no event, so loading a cue twice does not create
    ''' duplicates.
    ''' </summary>
    Public Sub loadEffectData(e As EffectData)
        Dim ef As Effect
        SyncLock syncObject
            For Each i In effectList
                If i.id = e.id Then
                    Exit Sub
                End If
            Next

            ' Copies into new lists so that later group edits on the effect do not change the
            ' EffectData that was passed in.
            Dim groups As New List(Of Guid)
            Dim parentGroups As New List(Of Guid)

            For Each g In e.originalGroups
                parentGroups.Add(g)
            Next

            For Each g In e.subGroups
                groups.Add(g)
            Next
            ' Names containing ".effect" are Python effects. A missing file still creates the
            ' effect, with empty code and failedEffect set, so it stays in the list and keeps its
            ' settings.
            If e.name.Contains(".effect") Then 'old python
                If My.Computer.FileSystem.FileExists(Common.App_Data & "effects\" & e.name) Then
                    Dim code As String = My.Computer.FileSystem.ReadAllText(Common.App_Data & "effects\" & e.name)
                    ef = New PythonEffect(groups, parentGroups, e.name, code, Common.getFilenameFromPath(e.name, False), showManager.AudioIn, showManager, e.id)
                Else
                    ef = New PythonEffect(groups, parentGroups, e.name, "", Common.getFilenameFromPath(e.name, False), showManager.AudioIn, showManager, e.id)
                    ef.failedEffect = True
                End If
            Else
                ' Starts empty so that a missing file leaves the scan below with nothing to read;
                ' bStepEffect then stays False and the effect is built as a node effect.
                Dim lines() As String = New String() {}
                If My.Computer.FileSystem.FileExists(Common.App_Data & "effects\" & e.name) Then
                    lines = My.Computer.FileSystem.ReadAllText(Common.App_Data & "effects\" & e.name).Split(ControlChars.Cr)
                End If
                Dim bStepEffect As Boolean = False
                For i = 0 To lines.Count - 1
                    If lines(i).Contains("<") Then
                        If Not lines(i).Contains("<stepEffect>") Then
                            Exit For
                        Else
                            bStepEffect = True
                            Exit For
                        End If
                    End If
                Next


                If bStepEffect Then 'step effects
                    Dim sEC As New StepEffectCore
                    If My.Computer.FileSystem.FileExists(Common.App_Data & "effects\" & e.name) Then
                        ' The path here includes the "effects\" prefix, as addEffect's loaders
                        ' receive it too, because the loaders are given paths relative to the app
                        ' data folder.
                        sEC.Load("effects\" & e.name)
                        ef = New StepEffect(groups, parentGroups, e.name, sEC, Common.getFilenameFromPath(e.name, False), showManager, e.id)
                    Else
                        ef = New StepEffect(groups, parentGroups, e.name, sEC, Common.getFilenameFromPath(e.name, False), showManager, e.id)
                        ef.failedEffect = True
                    End If
                Else
                    Dim node As New EffectNodeContainer(showManager)
                    If My.Computer.FileSystem.FileExists(Common.App_Data & "effects\" & e.name) Then
                        node.loadNodes("effects\" & e.name)
                        ef = New NodeEffect(groups, parentGroups, e.name, node, Common.getFilenameFromPath(e.name, False), showManager.AudioIn, showManager, e.id)
                    Else
                        ' A node effect built from an empty container marks the missing file
                        ' through failedEffect, without throwing.
                        ef = New NodeEffect(groups, parentGroups, e.name, node, Common.getFilenameFromPath(e.name, False), showManager.AudioIn, showManager, e.id)
                        ef.failedEffect = True
                    End If
                End If
            End If

            ef.effectStart = e.start
            ef.effectDuration = e.length
            ef.fadeInTime = e.fadeInTime
            ef.fadeOutTime = e.fadeOutTime
            ef.bFadeIn = e.fadeIn
            ef.bfadeOut = e.fadeOut
            ef.bKeyframes = e.useKeyframes
            ef.aggregationType = e.aggregationType
            ef.aggregationValue = e.aggregationValue
            ef.playbackMode = e.playbackMode
            ' The controls the effect type created are discarded and replaced by the saved ones,
            ' so saved control values take priority over the defaults in the file.
            ef.EffectInterface.controls.Clear()
            For Each control In e.controls
                ef.EffectInterface.addControl(control.Name, control.type, control.Value)
            Next

            ' A null keyframe list is skipped. Any keyframes are appended after those the effect
            ' already has.
            If Not IsNothing(e.keyframes) Then 'old versions didnt have keyframes
                For Each k In e.keyframes
                    ef.keyframes.Add(k)
                Next
            End If

            ef.colorCode = e.effectColor
            ' Marking it fromCue puts it under ClearDeadEffects, clearEffectsFromCue and
            ' setFadeAmount.
            ef.fromCue = True
            ef.enabled = True
            effectList.Add(ef)
        End SyncLock
        RaiseEvent EffectsListChanged()
    End Sub

    ''' <summary>
    ''' Builds a snapshot under the lock, so callers can walk the result without holding it. Order
    ''' matches the live list.
    ''' </summary>
    Public Function getAllEffectData() As List(Of EffectData)
        SyncLock syncObject
            Dim ret As New List(Of EffectData)
            For i = 0 To effectList.Count - 1
                ret.Add(effectList(i).getEffectSettings)
            Next
            Return ret
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the settings of the first effect with the id, or Nothing when none matches.
    ''' </summary>
    Public Function getEffectData(ByVal id As Guid) As EffectData
        SyncLock syncObject
        For i = 0 To effectList.Count - 1
            If effectList(i).id = id Then
                Return effectList(i).getEffectSettings
            End If
        Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Ends every effect before the list is cleared. The event is raised inside the lock.
    ''' </summary>
    Public Sub clearEffects()
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                effectList(i).endEffect()
            Next
            effectList.Clear()
            RaiseEvent EffectsListChanged()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes only effects loaded from a cue. The event is raised once, outside the lock, and only
    ''' if at least one effect was removed.
    ''' </summary>
    Public Sub clearEffectsFromCue()
        Dim bChanged = False
        SyncLock syncObject
            For i = effectList.Count - 1 To 0 Step -1
                If effectList(i).fromCue Then
                    effectList(i).endEffect()
                    effectList.RemoveAt(i)
                    bChanged = True
                End If
            Next
        End SyncLock
        If bChanged Then
            RaiseEvent EffectsListChanged()
        End If
    End Sub

    ''' <summary>
    ''' Ends and removes only the first effect with this id; the event is raised inside the lock.
    ''' </summary>
    Public Sub removeEffect(id As Guid)
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = id Then
                    effectList(i).endEffect()
                    effectList.RemoveAt(i)
                    RaiseEvent EffectsListChanged()
                    Exit For
                End If
            Next
        End SyncLock
    End Sub

    'used by "remove fixture from group selection"
    Private Sub removeEffectFromGroup(ByVal affectedGroups As List(Of Group), effectID As Guid)
        ' bEnding makes Process skip its whole pass while the effect's group lists are being
        ' changed.
        SyncLock syncObject
            bEnding = True
            For Each ef In effectList
                If ef.id = effectID Then
                    For Each g In affectedGroups
                        Dim id As Guid = g.getID() 'check the parent first
                        Dim bFound As Boolean = False

                        ' Case 1: the group was one the effect was applied to directly. All of its
                        ' leaf fixtures leave the effect, and fixtureCount drops by one for each
                        ' fixture actually removed.
                        If ef.parentGroups.Contains(id) Then ' the effect was applied directly to this group, remove all subgroups and then remove the parent
                            bFound = True
                            Dim fixChildren As New List(Of Guid)
                            getGUIDs(g, fixChildren) 'get list of children to remove
                            For Each f In fixChildren
                                If ef.groups.Contains(f) Then
                                    ef.groups.Remove(f)
                                    ef.fixtureCount -= 1
                                End If
                            Next
                            ef.parentGroups.Remove(id)
                        Else 'was not applied directly to this group, so run down the list individually
                            ' Case 2: the id is itself a fixture or leaf group in the effect, so
                            ' only that one entry is removed.
                            If ef.groups.Contains(id) Then
                                bFound = True
                                ef.groups.Remove(id)
                                ef.fixtureCount -= 1
                            End If

                            'if we didnt find the current group in either, then we need to check all of the parent groups of this effect to see if
                            'one of their children contains the removed guid.

                            'if the group has been manually teased apart, the parent might not contain all of the children
                            'since parent contains fix 1-4, but group contains only 1-3, removing fixture 4 would fail when iterating backwards.
                            'the groups.contains(fixture) check keeps it from attempting to remove it from the parent group.
                            If Not bFound And ef.parentGroups.Count > 0 Then
                                'iterate backwards
                                For i = ef.parentGroups.Count - 1 To 0 Step -1

                                    ' Checks whether the removed group contains this parent group;
                                    ' if so, every leaf of the removed group is taken out and the
                                    ' parent entry is dropped. Walking backwards keeps Remove from
                                    ' shifting the indices that are still to be visited.
                                    If Not IsNothing(g.findByID(ef.parentGroups(i))) Then 'the group contains the current parent, we therefor need to remove all of its children from the effect
                                        Dim fixChildren As New List(Of Guid)
                                        getGUIDs(g, fixChildren) 'get list of children to remove
                                        For Each f In fixChildren
                                            If ef.groups.Contains(f) Then
                                                ef.groups.Remove(f)
                                                ef.fixtureCount -= 1
                                            End If
                                        Next
                                        ef.parentGroups.Remove(ef.parentGroups(i))
                                    End If

                                Next
                            End If
                        End If
                    Next
                    ' An effect left with no parent groups has nothing to act on, so it is ended
                    ' and removed. Exit For follows at once, which keeps the For Each from going
                    ' on over the changed list.
                    If ef.parentGroups.Count = 0 Then
                        ef.endEffect()
                        effectList.Remove(ef)
                    End If
                    Exit For
                End If
            Next
            ' Cleared before the lock is released so that the next Process call runs normally.
            bEnding = False
        End SyncLock
        RaiseEvent EffectsListChanged()
    End Sub

    ''' <summary>
    ''' Collects the IDs of leaf groups (those with no children) under g into lst, depth first,
    ''' skipping IDs already present. Example: A with children B (leaves X, Y) and C (leaf Y) adds X
    ''' then Y once. If g is itself a leaf, its own id is added.
    ''' </summary>
    Private Sub getGUIDs(g As Group, lst As List(Of Guid))
        If g.getChildCount = 0 Then
            For i = 0 To lst.Count - 1
                If lst(i) = g.getID Then
                    Exit Sub
                End If
            Next
            lst.Add(g.getID)
        Else
            For i = 0 To g.getChildCount - 1
                getGUIDs(g.getChild(i), lst)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds each effect once for every matching entry in its groups list. Because getGUIDs removes
    ''' duplicates when it builds that list, an effect usually appears once.
    ''' </summary>
    Public Function getEffectsGUIDForGroup(id As Guid) As List(Of Guid)
        Dim ret As New List(Of Guid)
        SyncLock syncObject
            For Each e In effectList
                For Each g In e.groups
                    If g = id Then
                        ret.Add(e.id)
                    End If
                Next
            Next
        End SyncLock
        Return ret
    End Function

    ''' <summary>
    ''' Works on a snapshot from getAllEffectData, so the lock is not held while the group tree is
    ''' searched. A Nothing group gives an empty list.
    ''' </summary>
    Public Function getEffectsForGroup(grp As Group) As List(Of EffectData)
        Dim allEffectData = getAllEffectData()
        Dim ret As New List(Of EffectData)
        If IsNothing(grp) Then
            Return ret
        End If

        For Each ef In allEffectData
            Dim bFound As Boolean = False 'we want to check ALL of the children first, because some children are named the same as their parent (could cause an issue)
            ' Leaf fixtures are checked before the groups the effect was applied to; bFound keeps
            ' an effect that matched on a fixture from being added again by the parent check.
            For Each child In ef.subGroups
                If Not IsNothing(grp.findByID(child)) Then
                    ret.Add(ef)
                    bFound = True
                    Exit For
                End If
            Next

            If Not bFound Then
                For Each parent In ef.originalGroups
                    If Not IsNothing(grp.findByID(parent)) Then
                        ret.Add(ef)
                    End If
                Next
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' True as soon as any effect lists this id among its leaf groups.
    ''' </summary>
    Public Function GroupHasEffect(id As Guid) As Boolean
        SyncLock syncObject
            For Each e In effectList
                If e.groups.Contains(id) Then
                    Return True
                End If
            Next
        End SyncLock
        Return False
    End Function

    ''' <summary>
    ''' Merges the results of all effects that cover the fixture, in list order. The first result is
    ''' used as is, and each later one is combined with addAttributes(later, accumulated). For an
    ''' additive attribute with values 30 and 40 the merged value is 70. Returns Nothing when no
    ''' effect covers the id, so callers can tell "no effect" apart from a zero result.
    ''' </summary>
    Public Function getEffectModifier(id As Guid) As effectAttributes
        Dim count As Integer = 0
        Dim ret As New effectAttributes(New List(Of Integer))
        Dim bFound As Boolean = False
        SyncLock syncObject
            For Each e In effectList
                If e.groups.Contains(id) Then
                    If count = 0 Then
                        ret = e.getResult(id)
                    Else
                        ret = addAttributes(e.getResult(id), ret)
                    End If
                    count += 1
                    bFound = True
                End If
            Next
        End SyncLock
        If Not bFound Then
            Return Nothing
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Only the first effect with the id gets the keyframe. Exit Sub inside SyncLock still releases
    ''' the lock.
    ''' </summary>
    Public Sub addEffectKeyframe(ByVal effectID As Guid, ByVal keyTime As Double, controls As List(Of EffectUI.uiElement))
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    effectList(i).addKeyframe(keyTime, controls)
                    Exit Sub
                End If
            Next
        End SyncLock
    End Sub

    Public Sub updateEffectKeyframeTime(ByVal effectID As Guid, ByVal keyId As Guid, ByVal keyTime As Double)
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    effectList(i).updateKeyframeTime(keyId, keyTime)
                    Exit Sub
                End If
            Next
        End SyncLock
    End Sub

    Public Sub updateEffectKeyframe(ByVal effectID As Guid, ByVal keyId As Guid, ByVal keyTime As Double)
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    effectList(i).updateKeyframe(keyId, keyTime)
                    Exit Sub
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns Nothing when no effect has the id, and an empty list when the effect has no
    ''' keyframes.
    ''' </summary>
    Public Function getEffectKeyframes(effectID As Guid) As List(Of effectKeyframe)
        Dim toReturn As New List(Of effectKeyframe)
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    Dim keys As List(Of effectKeyframe) = effectList(i).getKeyframes
                    For v = 0 To keys.Count - 1 'need to clone because we dont want to leak control references past the effectContainer
                        toReturn.Add(keys(v).Clone)
                    Next
                    Return toReturn
                End If
            Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a new list, so adding to or removing from it leaves the effect's own list untouched.
    ''' Returns Nothing when no effect has the id.
    ''' </summary>
    Public Function getEffectControls(effectID As Guid) As List(Of EffectUI.uiElement)
        Dim toReturn As New List(Of EffectUI.uiElement)
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    Dim controls = effectList(i).EffectInterface.controls
                    For v = 0 To controls.Count - 1
                        toReturn.Add(controls(v))
                    Next
                    Return toReturn
                End If
            Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Refills the effect's existing controls list in place instead of replacing it, so any other
    ''' holder of that list instance sees the new controls.
    ''' </summary>
    Public Sub setEffectControls(effectID As Guid, controls As List(Of EffectUI.uiElement))
        Dim toReturn As New List(Of EffectUI.uiElement)
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    effectList(i).EffectInterface.controls.Clear()
                    For v = 0 To controls.Count - 1
                        effectList(i).EffectInterface.controls.Add(controls(v))
                    Next
                    Return
                End If
            Next
        End SyncLock
    End Sub

    Public Sub clearEffectOverride(effectID As Guid)
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    effectList(i).clearOverrideKeyframe()
                    Return
                End If
            Next
        End SyncLock
    End Sub

    Public Sub setEffectOverride(effectID As Guid, controls As List(Of EffectUI.uiElement))
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    effectList(i).setOverrideKeyframe(controls)
                    Return
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns right after the one Remove, so the For Each never continues over the changed
    ''' collection.
    ''' </summary>
    Public Sub removeEffectKeyframe(effectID As Guid, id As Guid)
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    For Each k In effectList(i).keyframes
                        If k.id = id Then
                            effectList(i).keyframes.Remove(k)
                            Return
                        End If
                    Next
                    Return
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' An unknown id reports False, the same as a working effect.
    ''' </summary>
    Public Function getEffectFailed(effectID As Guid) As Boolean
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    Return effectList(i).failedEffect
                End If
            Next
        End SyncLock
        Return False
    End Function

    Public Function getEffectEnabled(effectID As Guid) As Boolean
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    Return effectList(i).enabled
                End If
            Next
        End SyncLock
        Return False
    End Function

    Public Sub setEffectEnabled(effectID As Guid, enabled As Boolean)
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    effectList(i).enabled = enabled
                    Return
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Duration and progress both return 0 for an unknown id.
    ''' </summary>
    Public Function getEffectDuration(effectID As Guid) As Double
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    Return effectList(i).effectDuration
                End If
            Next
        End SyncLock
        Return 0
    End Function

    Public Function getEffectProgress(effectID As Guid) As Double
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    Return effectList(i).progress
                End If
            Next
        End SyncLock
        Return 0
    End Function

    Public Function getEffectName(effectID As Guid) As String
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    Return effectList(i).Name
                End If
            Next
        End SyncLock
        Return ""
    End Function

    ''' <summary>
    ''' Inverts each effect on its own, so effects that were mixed on and off stay mixed, with their
    ''' states swapped.
    ''' </summary>
    Public Sub toggleEffects()
        SyncLock syncObject
            For Each e In effectList
                e.enabled = Not e.enabled
            Next
        End SyncLock
    End Sub

    Public Function isEffectFromCue(effectID As Guid) As Boolean
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    Return effectList(i).fromCue
                End If
            Next
        End SyncLock
        Return False
    End Function

    ''' <summary>
    ''' Color.Transparent is the value returned for an unknown id.
    ''' </summary>
    Public Function getEffectColor(effectID As Guid) As Color
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    Return effectList(i).colorCode
                End If
            Next
        End SyncLock
        Return Color.Transparent
    End Function

    ''' <summary>
    ''' Replaces the effect's keyframes with new keyframe objects that copy the time, bounds, drag
    ''' and selection state, and each gets its own controls list. Later changes to which controls
    ''' the caller's keyframes hold therefore do not reach the effect.
    ''' </summary>
    Public Sub setEffectKeyframes(effectID As Guid, keys As List(Of effectKeyframe))
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    effectList(i).keyframes.Clear()
                    For n = 0 To keys.Count - 1
                        Dim ky As New effectKeyframe
                        ky.bounds = keys(n).bounds
                        ky.drag = keys(n).drag
                        ky.keyTime = keys(n).keyTime
                        ky.selected = keys(n).selected
                        ky.bounds = keys(n).bounds
                        ky.controls = New List(Of EffectUI.uiElement)
                        For v = 0 To keys(n).controls.Count - 1
                            ky.controls.Add(keys(n).controls(v))
                        Next
                        effectList(i).keyframes.Add(ky)
                    Next
                    Return
                End If
            Next
        End SyncLock
    End Sub

    Public Sub setEffectFadeIn(ByVal effectID As Guid, val As Boolean)
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    effectList(i).bFadeIn = val
                    Return
                End If
            Next
        End SyncLock
    End Sub

    Public Sub setEffectFadeOut(ByVal effectID As Guid, ByVal val As Boolean)
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    effectList(i).bfadeOut = val
                    Return
                End If
            Next
        End SyncLock
    End Sub

    Public Sub setEffectUseKeyframes(ByVal effectID As Guid, ByVal val As Boolean)
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    effectList(i).bKeyframes = val
                    Return
                End If
            Next
        End SyncLock
    End Sub

    Public Sub setEffectFadeInTime(ByVal effectID As Guid, ByVal val As Double)
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    effectList(i).fadeInTime = val
                    Return
                End If
            Next
        End SyncLock
    End Sub

    Public Sub setEffectFadeOutTime(ByVal effectID As Guid, ByVal val As Double)
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    effectList(i).fadeOutTime = val
                    Return
                End If
            Next
        End SyncLock
    End Sub

    Public Function effectUsesKeyframes(ByVal effectID As Guid) As Boolean
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    Return effectList(i).bKeyframes
                End If
            Next
        End SyncLock
        Return False
    End Function

    ''' <summary>
    ''' This setter and the ones below change only the first effect whose id matches and are
    ''' silently ignored for an unknown id.
    ''' </summary>
    Public Sub setEffectAggregationType(ByVal effectID As Guid, ByVal type As Effect.AggregationTypes)
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    effectList(i).aggregationType = type
                    Return
                End If
            Next
        End SyncLock
    End Sub

    Public Sub setEffectAggregationValue(ByVal effectID As Guid, ByVal val As Integer)
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    effectList(i).aggregationValue = val
                    Return
                End If
            Next
        End SyncLock
    End Sub

    Public Sub setEffectPlaybackMode(ByVal effectID As Guid, ByVal mode As Effect.PlaybackModes)
        SyncLock syncObject
            For i = 0 To effectList.Count - 1
                If effectList(i).id = effectID Then
                    effectList(i).playbackMode = mode
                    Return
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Merges two attribute sets. The result starts with a's attribute types, then b's names and
    ''' categories are added. For each attribute: if a blends additively, the value is a plus b.
    ''' Otherwise, when the merged entry's mode is mix, a's value replaces it. In getEffectModifier,
    ''' a is the later effect, so for mixed attributes the later effect's value is kept.
    ''' </summary>
    Public Function addAttributes(ByVal a As effectAttributes, ByVal b As effectAttributes) As effectAttributes
        Dim toReturn As effectAttributes = New effectAttributes(a.getTypeList) 'toReturn starts with names from a, but without the values of A (setup names and catetory only)
        For i = 0 To b.getAttributeCount - 1 'add in B's names and catetories 
            toReturn.addAttribute(AttributeRegistry.getName(b.getAttributeByIndex(i).type), AttributeRegistry.getCategory(b.getAttributeByIndex(i).type))
        Next

        For i = 0 To toReturn.getAttributeCount - 1
            Dim attribute As Integer = toReturn.getAttributeByIndex(i).type
            If a.getAttribute(attribute).blendingMode = effectAttributeData.blendMode.add Then 'we have an additive value
                toReturn.getAttributeByIndex(i).value = a.getAttribute(attribute).value + b.getAttribute(attribute).value
            Else 'we have a mix value
                If toReturn.getAttributeByIndex(i).blendingMode = effectAttributeData.blendMode.mix Then 'if existing value is a mix, replace it with the new mix
                    toReturn.getAttributeByIndex(i).value = a.getAttribute(attribute).value
                    toReturn.getAttributeByIndex(i).blendingMode = effectAttributeData.blendMode.mix
                End If
            End If
        Next
        Return toReturn
    End Function


    ''' <summary>
    ''' Runs once per tick. Under the lock, effects that flagged themselves with removeMe are ended
    ''' and dropped, then each remaining effect is processed in list order. The whole pass is
    ''' skipped while bEnding is set.
    ''' </summary>
    Public Sub Process()
        Try
            If Not bEnding Then
                SyncLock syncObject
                    ' Walks backwards so that RemoveAt does not skip the effect after a removed
                    ' one.
                    For i = effectList.Count - 1 To 0 Step -1
                        If effectList(i).removeMe Then
                            effectList(i).endEffect()
                            effectList.RemoveAt(i)
                        End If
                    Next

                    For i = 0 To effectList.Count - 1
                        If effectList(i).removeMe Then
                            effectList(i).endEffect()
                            effectList.RemoveAt(i)
                        End If
                        effectList(i).processEffect()
                    Next
                End SyncLock
            End If
        Catch ex As Exception
            ' Any exception stops the effects that were still to run in this pass. The exception
            ' is logged and not rethrown, so the caller's timing loop keeps running.
            Log.logError(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Public Function getFadeAmount() As Double
        SyncLock syncObject
            Return fadeAmount
        End SyncLock
    End Function

    ''' <summary>
    ''' Stores the value and passes it on only to effects loaded from a cue; effects added by hand
    ''' keep their own fade.
    ''' </summary>
    Public Sub setFadeAmount(fade As Double)
        SyncLock syncObject
            fadeAmount = fade
            For i = effectList.Count - 1 To 0 Step -1
                If effectList(i).fromCue Then
                    effectList(i).fade = fade 'effect will redo checks on progress internally
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Clamps to 0 to 255 before converting, so CByte never overflows: 300 gives 255 and -5 gives
    ''' 0.
    ''' </summary>
    Private Function byteSafe(ByVal value As Integer) As Byte
        If value > 255 Then
            value = 255
        ElseIf value < 0 Then
            value = 0
        End If
        Return CByte(value)
    End Function
End Class
