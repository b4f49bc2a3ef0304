' Keeps the show's cue lists in step with the live groups and effects. It adds and updates cues
' from the current state, lays cues end to end, and rebuilds the device and effect snapshots
' stored on each cue. Adding or updating a cue moves free-standing effects into that cue and
' captures tracking data from the groups. It then calls updateSnapshots, which re-times cues
' through refactorCues and either starts the background worker or, when nothing moved, runs an
' effects-only BuildSnapshots pass directly. The worker finds cues flagged rebuilding and replays
' their crossfades into the shared group tree under its thread lock, reading the results back as
' shadows; a request made while it is busy sets cancelRebuild, which stops the pass at its next
' cue and restarts it on completion. LoadGroupsFromTime, groupValuesFromTime and getFadeFactor
' work out the fade position of the cue active at a given time.
Imports System.Threading

Public Class CueManagement
    Private showManager As ShowData
    ''' <summary>
    ''' Set when a rebuild is requested while the worker is busy, or through cancelRebuilding.
    ''' BuildSnapshots checks it before each cue's device pass and stops there; the completion
    ''' handler clears it and starts a new pass.
    ''' </summary>
    Private cancelRebuild As Boolean = False
    Private WithEvents rebuildCues As New ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Passed to the restarted worker. DoWork does not read its argument, so the cues actually
    ''' rebuilt are the ones whose rebuilding flag is set.
    ''' </summary>
    Private rebuildStartCue As Cue
    ''' <summary>
    ''' Effect ids queued by addKillEffect, to be ended at the next added or updated cue.
    ''' addCueEffects drops an id from here once it matches an effect being added to that same cue.
    ''' </summary>
    Public killEffectList As New List(Of Guid)
    ''' <summary>
    ''' Type given to each cue made by addCue; changed through cueTypeChanged.
    ''' </summary>
    Public lastCueType As Cue.cueTypes = Cue.cueTypes.Hold
    ''' <summary>
    ''' Raised synchronously on the calling thread, so when BuildSnapshots runs inside the worker,
    ''' the handlers run on the worker thread.
    ''' </summary>
    Public Event UpdateEffectInterfaces() 'Events tell the timeline its time to update.

    Public Sub New(sm As ShowData)
        showManager = sm
    End Sub

    ''' <summary>
    ''' Only sets the flag. The running pass stops at its next cue, and because the flag is still
    ''' set when the pass completes, the completion handler starts a new pass.
    ''' </summary>
    Public Sub cancelRebuilding()
        cancelRebuild = True
    End Sub

    ''' <summary>
    ''' Builds a cue from the current live state and inserts it under parent. rebuildTracking True
    ''' takes the full updateSnapshots path; False only re-times the list with refactorCues and
    ''' leaves the snapshots as they are.
    ''' </summary>
    Public Function addCue(name As String, time As Double, parent As Cue, Optional rebuildTracking As Boolean = True) As Cue
        Dim c As New Cue(name)
        Dim devices As New List(Of GroupData)
        ' The time given here only decides where the cue sorts, because refactorCues later
        ' rewrites every start time so that cues sit end to end.
        c.setStartTime(time, False)
        c.setLength(showManager.settings.CueLength)
        c.setFadeIn(showManager.settings.CueFade)

        'Find current effects
        Dim effectDataArray As List(Of EffectData) = showManager.Effects.getAllEffectData()
        ' Each effect not yet owned by a cue is attached to the new cue with fromCue set. The
        ' second loop then removes from the global effect list, by id, those entries of
        ' effectDataArray whose fromCue is still False.
        If Not IsNothing(effectDataArray) Then
            For Each e As EffectData In effectDataArray
                If e.fromCue = False Then
                    Dim tempData As EffectData = e
                    tempData.parentCue = c
                    tempData.fromCue = True
                    c.addEffect(tempData)
                End If
            Next

            'effectDataArray is now "stale" and should be removed from the effect list
            For i As Integer = effectDataArray.Count - 1 To 0 Step -1
                If effectDataArray(i).fromCue = False Then
                    showManager.Effects.removeEffect(effectDataArray(i).id)
                End If
            Next
        End If

        ' The worker's device pass starts from the first flagged cue in a list.
        c.rebuilding = True 'Set the flag to trigger rebuild

        ' The pending kill ids travel with the cue; BuildSnapshots ends the matching effects when
        ' it reaches this cue.
        c.setKillEffects(showManager.cueManager.killEffectList)
        c.setCueType(lastCueType)

        'find parent, set startTime
        parent.addChild(c)

        ' Tracking data is read from the live groups at the requested time, before refactorCues
        ' re-times the cue.
        c.setTrackingData(showManager.groupManager.createTrackingData(devices, showManager.groups, c.getStartTime(False)))
        If rebuildTracking Then
            ' Full path: re-time and save, flag this cue and the cues after it, and start the
            ' worker.
            showManager.cueManager.updateSnapshots(c, True, True, True, True)
        Else
            showManager.cueManager.refactorCues(showManager.cues) 'Otherwise we just need to shuffle duration
        End If

        'load this in and clear the overrides to eliminate artifacts
        showManager.groups.clearOverrides(True)
        showManager.groups.clearPalettes()

        ' Saved under "Cue Added"; updateSnapshots may already have saved under "Cue Moved" if the
        ' order changed.
        showManager.files.saveCues("Cue Added", False)
        RaiseEvent UpdateEffectInterfaces()
        Return c
    End Function


    ''' <summary>
    ''' Applies the live state to the last selected cue in the mode picked in UpdateCueDialog.
    ''' Keyframe adds a tracking keyframe at the transport time, Overwrite replaces the tracking
    ''' data, and Add layers the live values over the cue's tracking. Each mode first moves the
    ''' free-standing effects into the cue.
    ''' </summary>
    Public Sub updateSelectedCue()
        If showManager.selectedCues.Count > 0 Then
            Using update As New UpdateCueDialog
            If update.ShowDialog = Windows.Forms.DialogResult.OK Then
                ' The last entry of selectedCues is the one updated when several cues are
                ' selected.
                Dim selectedCue As Cue = showManager.selectedCues(showManager.selectedCues.Count - 1)
                Dim continueAction As Boolean = True
                If update.Value = UpdateCueDialog.updateTypes.Keyframe Then
                    addCueEffects(selectedCue)
                    addKeyframeCueData(selectedCue)
                ElseIf update.Value = UpdateCueDialog.updateTypes.Overwrite Then
                    addCueEffects(selectedCue)
                    overwriteCueData(selectedCue)
                ElseIf update.Value = UpdateCueDialog.updateTypes.Add Then
                    ' The prompt warns that Add clears the cue's keyframes. Declining leaves the
                    ' cue, its effects and the kill list untouched, and skips the rebuild and save
                    ' below.
                    If selectedCue.isUsingMultipleKeyframes() Then
                        If MsgBox("This action will clear this cues keyframes, would you like to continue?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                            addCueEffects(selectedCue)
                            addCueData(selectedCue)
                        Else
                            continueAction = False
                        End If
                    Else
                        addCueEffects(selectedCue)
                        addCueData(selectedCue)
                    End If
                End If

                ' After a change, snapshots are rebuilt and live overrides and palettes cleared.
                ' When the transport is stopped it re-seeks to the current time so the outputs
                ' reflect the rebuilt cue.
                If continueAction Then
                    showManager.cueManager.updateSnapshots(selectedCue, True, True, True, True)
                    showManager.groups.clearOverrides(True)
                    showManager.groups.clearPalettes()

                    If Not showManager.transport.isPlaying Then
                        showManager.transport.setPosition(TimeHandler.time, False, True, True)
                    End If

                    showManager.files.saveCues("Cue Updated", False)
                End If
            End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Replaces the cue's tracking data with the groups' current values, read at the cue's start
    ''' time.
    ''' </summary>
    Private Sub overwriteCueData(c As Cue)
        Dim devices As New List(Of GroupData)
        c.setTrackingData(showManager.groupManager.createTrackingData(devices, showManager.groups, c.getStartTime(False)))
    End Sub

    ''' <summary>
    ''' Layers live values over the cue's stored tracking. The live state is captured and cloned,
    ''' loadTracking resets the groups to the cue's tracking and applies the clones on top, and the
    ''' combined state is read back as the new tracking data.
    ''' </summary>
    Private Sub addCueData(c As Cue)
        Dim devices As New List(Of GroupData)
        'Tracking data is incremental, need to layer it
        Dim prevTrack As List(Of GroupData) = showManager.groupManager.createTrackingData(New List(Of GroupData), showManager.groups, c.getStartTime(False))
        For i As Integer = 0 To prevTrack.Count - 1
            ' loadTracking clears the groups and rewrites the value lists of the layer it
            ' receives, so that layer is built from clones.
            devices.Add(DirectCast(prevTrack.Item(i).Clone, GroupData))
        Next

        ' cumulative False makes loadTracking use the cue's tracking data as the base layer.
        loadTracking(c, devices, False)
        ' Read after loadTracking has applied both layers, so it holds the cue's tracking with the
        ' live values on top.
        Dim fullTrack As List(Of GroupData) = showManager.groupManager.createTrackingData(New List(Of GroupData), showManager.groups, c.getStartTime(False))
        c.setTrackingData(fullTrack)
    End Sub

    ''' <summary>
    ''' Stores the live values as a keyframe at the current transport time rather than at the cue
    ''' start.
    ''' </summary>
    Private Sub addKeyframeCueData(c As Cue)
        Dim devices As New List(Of GroupData)
        c.addTrackingKeyframeData(showManager.groupManager.createTrackingData(devices, showManager.groups, TimeHandler.time), TimeHandler.time)
    End Sub

    ''' <summary>
    ''' Same effect hand-over as addCue, followed by applying the kill list to this cue.
    ''' </summary>
    Private Sub addCueEffects(c As Cue)
        'Find current effects
        Dim effectDataArray As List(Of EffectData) = showManager.Effects.getAllEffectData()
        If Not IsNothing(effectDataArray) Then
            For Each e As EffectData In effectDataArray
                If e.fromCue = False Then
                    Dim tempData As EffectData = DirectCast(e, EffectData)
                    tempData.parentCue = c
                    tempData.fromCue = True
                    c.addEffect(tempData)
                End If
            Next
            'effectDataArray is now "stale" and should be removed from the effect list
            For i As Integer = effectDataArray.Count - 1 To 0 Step -1
                If effectDataArray(i).fromCue = False Then
                    showManager.Effects.removeEffect(effectDataArray(i).id)
                End If
            Next
        End If

        Dim cueEffects As List(Of EffectData) = c.getEffects
        ' An effect that is both added to this cue and queued for killing cancels out: it is
        ' removed from the cue and its id dropped from killEffectList. Both loops run backwards so
        ' RemoveAt does not shift the indexes still to be visited. The ids left over are stored on
        ' the cue so BuildSnapshots ends those earlier effects here.
        For i As Integer = cueEffects.Count - 1 To 0 Step -1
            For ii As Integer = killEffectList.Count - 1 To 0 Step -1
                If cueEffects(i).id = killEffectList(ii) Then
                    c.removeEffect(i)
                    killEffectList.RemoveAt(ii)
                End If
            Next
        Next
        c.setKillEffects(killEffectList)
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. For each cue list, it rebuilds device snapshots from the first
    ''' flagged cue onward, then carries effects through the whole list.
    ''' </summary>
    Private Sub rebuildCues_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles rebuildCues.DoWork
        System.Threading.Thread.CurrentThread.CurrentUICulture = uiElements.us
        For ii As Integer = 0 To showManager.data.Count - 1
            Dim currentList As Cue = showManager.data(ii).cues
            Dim children As List(Of Cue) = New List(Of Cue)
            Dim startTime As Double = currentList.getStartTime(False)
            ' A large time is passed so that getCueAtTime collects the cues of the whole list
            ' rather than those up to a playback point.
            currentList.getCueAtTime(1000000.0, children)
            For i As Integer = 0 To children.Count - 1
                'Look for a cue that has the rebuild boolean set. Typically only occurs at 1 spot (with the exception of multiple cues being dropped in at the same spot)
                'If we don't do this, the full list of thousands of cues could be rebuilt, which would potentially take minutes to accomplish.
                If children(i).rebuilding Then
                    BuildSnapshots(children(i), currentList, False)
                    Exit For
                End If
            Next

            'Rebuild the effects of the whole list from its first cue.
            'This only carries the effects and won't take long at all.
            If children.Count > 0 Then
                ' Runs even when the device pass above was cut short by cancelRebuild, since the
                ' effects-only mode never checks that flag.
                BuildSnapshots(children(0), currentList, True)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs when a pass ends. It logs any exception thrown in DoWork, and if a rebuild was
    ''' requested during the pass, it clears the flag and starts a new one.
    ''' </summary>
    Private Sub rebuildCues_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles rebuildCues.RunWorkerCompleted
        If Not IsNothing(e.Error) Then
            Log.logError(e.Error.Message, e.Error.StackTrace)
        End If
        If cancelRebuild Then
            cancelRebuild = False
            ' The restart is done here because RunWorkerAsync throws while IsBusy is still true,
            ' and IsBusy is false by the time this handler runs.
            rebuildCues.RunWorkerAsync(rebuildStartCue)
        End If
    End Sub


    ''' <summary>
    ''' Entry point after a cue edit. With a cue and bOriginal, it re-times the list and saves if
    ''' the order changed or forceSave is set; if nothing moved, it drops to an effects-only pass.
    ''' Otherwise it flags the cue before c and every cue from just before c's start, then hands
    ''' them to the worker. skipSave suppresses only the save.
    ''' </summary>
    Public Sub updateSnapshots(c As Cue, forceSave As Boolean, Optional bOriginal As Boolean = True, Optional rebuild As Boolean = True, Optional skipSave As Boolean = False)
        'A cue that isn't the first cue has been added to the list, need to rebuild the snapshots inside
        Dim cList As New List(Of Cue)
        Dim previousCue As Cue = Nothing
        If bOriginal And Not IsNothing(c) Then
            showManager.cues.getCueAtTime(c.getStartTime(False), cList)
            ' Of the cues collected up to c's start, the second-to-last is taken as the cue before
            ' c; when only one is collected, that one is used.
            If cList.Count > 1 Then : previousCue = cList.Item(cList.Count - 2) : ElseIf cList.Count > 0 Then : previousCue = cList.Item(0) : End If

            ' refactorCues always runs here because it is the left operand. forceSave only decides
            ' whether to save when nothing moved.
            If refactorCues(showManager.cues) Or forceSave Then
                If Not skipSave And showManager.cues.getChildCount > 0 Then
                    showManager.files.saveCues("Cue Moved", False)
                End If
            Else
                rebuild = False 'Cues haven't been shifted, we probably just updated values and need to simply rebuild effects
            End If
        End If

        ' isInitializing forces the worker path even when refactorCues reported no move.
        If rebuild Or showManager.isInitializing Then
            If Not IsNothing(previousCue) Then
                'Cue is priorly aligned (not the first so previous wasn't nothing), always trigger rebuild of the cue that contains the cue selection
                previousCue.rebuilding = True

                Dim childrenList As New List(Of Cue)
                ' Gives 0.1 of slack: with c at 12.0, every cue starting at 11.9 or later is
                ' flagged, c included.
                Dim thisTime As Double = c.getStartTime(False) - 0.1
                showManager.cues.getCueAtTime(1000000.0, childrenList)
                For i As Integer = 0 To childrenList.Count - 1
                    'Trigger all proceeding cues to rebuild, they may update nested parameters which will in turn cascade down the line.
                    If childrenList(i).getStartTime(False) >= thisTime Then
                        childrenList(i).rebuilding = True
                    End If
                Next
            End If

            ' Only one pass runs at a time. A request made during a pass stores the cue and sets
            ' cancelRebuild, so the running pass stops early and the completion handler restarts
            ' it.
            If Not rebuildCues.IsBusy Then
                rebuildCues.RunWorkerAsync(c)
            Else
                rebuildStartCue = c
                cancelRebuild = True
            End If
        Else
            'Same cueList (base class cue) -- Faster method to simulate a full rebuild.
            BuildSnapshots(showManager.cues, showManager.cues, True) 'Carry effects
        End If

        RaiseEvent UpdateEffectInterfaces()
    End Sub

    ''' <summary>
    ''' Walks the cues of cuelist that start at or after startCue, in order. Unless effectsOnly, for
    ''' each cue it replays the previous cue's data into the shared groups, crossfades to this cue,
    ''' reads the result back as shadows, strips default values and stores the result as the cue's
    ''' data. In both modes it tracks which effects are active at each cue, sets their timing and
    ''' colours, and stores the active set as the cue's effect snapshot.
    ''' </summary>
    Private Sub BuildSnapshots(startCue As Cue, cuelist As Cue, Optional effectsOnly As Boolean = False)
        Const max_effects As Integer = 64
        ' Each slot holds the id of an active effect, and the slot index picks that effect's
        ' display colour; freed slots are reused. When all 64 slots are taken, a new effect keeps
        ' whatever colour it already had.
        Dim effectColors(max_effects - 1) As Guid

        Dim childCues As New List(Of Cue)
        cuelist.getCueAtTime(1000000.0, childCues)

        Dim previousCue As New List(Of GroupData)
        Dim addCueData As New List(Of GroupData)
        Dim preCueData As New List(Of GroupData)
        Dim postCueData As New List(Of GroupData)


        Dim prevEffectData As New List(Of EffectData)


        Dim killEffects As List(Of Guid)
        Dim hold As List(Of EffectData)
        Dim i As Integer

        'If the first cue we run into is marked as rebuild, we should rebuild the chain after it
        Dim st As Double = startCue.getStartTime(False)

        'For devices... Only rebuild cues that have not started or are cues that are rebuilding themselves.
        Dim defaultData As New List(Of GroupData)
        If Not effectsOnly Then
            showManager.groups.getDefaults(defaultData)
            'Clear effect snapshots as we will rebuild each effect that is overlapped by a prior effect at this point.
            cuelist.setEffectSnapshot(New List(Of EffectData))
        End If

        ' Despite its name, this only marks the first processed cue. At that cue the active
        ' effects are seeded from the previous cue's snapshot, and this happens once.
        Dim skipDevices As Boolean = True
        ' Effects fading out over a cue stay active for that cue and are dropped at the next one.
        Dim markActiveForRemoval As New List(Of EffectData)
        Dim resultData As List(Of GroupData) = Nothing
        For i = 0 To childCues.Count - 1
            If childCues.Item(i).getStartTime(False) >= st Then
                If Not effectsOnly Then
                    resultData = New List(Of GroupData)
                    ' Checked only in device mode; a newer request abandons the pass at this
                    ' point.
                    If cancelRebuild Then
                        Exit For
                    End If

                    If childCues(i).getTracking Then
                        addCueData = childCues(i).getTrackingData()
                    Else
                        addCueData = childCues(i).getCueData
                    End If

                    ' The previous cue's stored data, not its tracking, is the crossfade source;
                    ' the first cue uses the list's own data instead.
                    If i > 0 Then
                        previousCue = childCues.Item(i - 1).getCueData
                    Else
                        previousCue = cuelist.getCueData
                    End If

                    'Clear the device manager of shadows, this will prep the system to relay in levels.
                    While Not showManager.groups.isThreadValid
                        Thread.Yield()
                    End While

                    showManager.groups.setThreadLock(Thread.CurrentThread.ManagedThreadId)
                    showManager.groups.clearShadows()
                    ' Palettes used by the cue are recalled into the shadows before the crossfade.
                    For u As Integer = 0 To addCueData.Count - 1
                        If addCueData.Item(u).palettes.Count > 0 Then
                            For Each pID As Guid In addCueData.Item(u).palettes
                                showManager.palettes.recallPaletteShadows(pID, addCueData.Item(u).groupID)
                            Next
                        End If
                    Next

                    ' A ratio of 1.0 at the cue's end time gives the fully reached state; for
                    ' example, a cue at 8 with length 4 is evaluated at 12. When the cue has a
                    ' fade-out, the previous data is crossfaded toward an empty target instead of
                    ' the cue's own data.
                    Dim ct As Double = childCues.Item(i).getStartTime(False) + childCues.Item(i).getLength
                    If childCues.Item(i).getFadeOut = 0 Then
                        showManager.groups.crossfadeGroups(previousCue, addCueData, 1.0, ct, True)
                    Else
                        showManager.groups.crossfadeGroups(previousCue, New List(Of GroupData), 1.0, ct, True)
                    End If
                    ' Collects every group whose shadows now hold attributes.
                    getShadows(showManager.groups, resultData)
                    showManager.groups.setThreadLock(-1)
                End If

                'Effects. If there are effects that happen before this point, we need to carry over those effects.
                If skipDevices And i > 0 Then
                    hold = childCues.Item(i - 1).getEffectSnapshotData()
                    For u As Integer = 0 To hold.Count - 1
                        prevEffectData.Add(hold.Item(u))
                    Next
                    skipDevices = False
                End If

                Dim childrenEffects As List(Of EffectData) = childCues.Item(i).getEffects()
                killEffects = childCues.Item(i).getKillEffects()

                'Add anything we don't already have
                For u As Integer = 0 To childrenEffects.Count - 1
                    ' An effect already in the active set, as found by Contains, keeps its earlier
                    ' timing. A new effect takes this cue's start, fade-in and length, and claims
                    ' the first free colour slot.
                    If Not prevEffectData.Contains(childrenEffects(u)) Then
                        Dim eff As EffectData = childrenEffects(u)
                        eff.start = childCues.Item(i).getStartTime(False)
                        eff.fadeInTime = childCues(i).getFadeIn
                        eff.length = childCues(i).getLength
                        showManager.Effects.updateEffectTimeForID(eff.id, eff.length, eff.start, eff.fadeInTime, eff.fadeOutTime)

                        For ii As Integer = 0 To effectColors.Count - 1
                            If effectColors(ii) = Guid.Empty Then
                                effectColors(ii) = eff.id
                                eff.effectColor = uiElements.ColorFromInt(ii, 8, 0.75)
                                Exit For
                            End If
                        Next
                        childrenEffects(u) = eff  'Replace it with the original.
                        prevEffectData.Add(childrenEffects(u))
                    End If
                Next

                'Remove anything that should end here. Skipping over the referencing cue (a cue can't be terminated and restarted on the same cue)
                For u As Integer = prevEffectData.Count - 1 To 0 Step -1
                    ' Effects marked at the previous cue finished their fade-out there. They are
                    ' removed now and their colour slots freed.
                    If markActiveForRemoval.Contains(prevEffectData(u)) Then
                        For uu As Integer = 0 To effectColors.Count - 1
                            If effectColors(uu) = prevEffectData(u).id Then
                                effectColors(uu) = Guid.Empty
                            End If
                        Next
                        prevEffectData.RemoveAt(u)
                    End If
                Next
                markActiveForRemoval.Clear()

                For ii As Integer = prevEffectData.Count - 1 To 0 Step -1
                    ' For a killed effect, the cut is hard when the previous cue fades out or the
                    ' effect has no fade-out: the length runs to this cue's start (start 10, cue
                    ' at 30 gives 20) and the effect leaves the set now. Otherwise it fades over
                    ' this cue's fade-in: with fade-in 2 the length becomes 22, and the effect
                    ' stays in this snapshot and is marked for removal at the next cue.
                    If killEffects.Contains(prevEffectData.Item(ii).id) Then
                        Dim eff As EffectData = prevEffectData.Item(ii)
                        If (i > 0 AndAlso childCues.Item(i - 1).getFadeOut > 0) Or Not eff.fadeOut Then
                            eff.length = childCues.Item(i).getStartTime(False) - eff.start
                            If i > 0 Then eff.fadeOutTime = childCues.Item(i - 1).getFadeOut
                            prevEffectData.Remove(prevEffectData.Item(ii))

                            For u As Integer = 0 To effectColors.Count - 1
                                If effectColors(u) = eff.id Then
                                    effectColors(u) = Guid.Empty
                                End If
                            Next
                        Else
                            eff.fadeOutTime = childCues.Item(i).getFadeIn
                            eff.length = childCues.Item(i).getStartTime(False) - eff.start + eff.fadeOutTime

                            prevEffectData.Item(ii) = eff
                            If Not markActiveForRemoval.Contains(prevEffectData.Item(ii)) Then : markActiveForRemoval.Add(prevEffectData.Item(ii)) : End If
                        End If
                        ' The new timing is pushed to both the global effect list and cuelist.
                        showManager.Effects.updateEffectTimeForID(eff.id, eff.length, eff.start, eff.fadeInTime, eff.fadeOutTime)
                        cuelist.updateEffectLength(eff.id, eff.length, eff.start, eff.fadeInTime, eff.fadeOutTime)
                    End If
                Next

                ' Effects still running at the last cue are stretched to its end; for example, a
                ' last cue at 50 with length 10 and an effect starting at 20 gives length 40.
                ' Effects marked for removal keep their fade-out length. This step is not reached
                ' when the loop exits early.
                If i = childCues.Count - 1 Then
                    'Final cue. Extend effects to the end of the cue at the minimum.
                    For ii As Integer = 0 To prevEffectData.Count - 1
                        If Not markActiveForRemoval.Contains(prevEffectData(ii)) Then
                            Dim eff As EffectData = prevEffectData.Item(ii)
                            eff.length = (childCues.Item(i).getStartTime(False) + childCues.Item(i).getLength) - eff.start
                            prevEffectData.Item(ii) = eff
                            eff.parentCue.setEffectLength(eff.id, eff.length)
                            showManager.Effects.updateEffectTimeForID(eff.id, eff.length, eff.start, eff.fadeInTime, eff.fadeOutTime)
                            cuelist.updateEffectLength(eff.id, eff.length, eff.start, eff.fadeInTime, eff.fadeOutTime)
                        End If
                    Next
                End If

                If Not effectsOnly Then
                    ' Values equal to the defaults are removed before storing, so a cue's data
                    ' holds only what differs from the defaults.
                    cullDefaults(resultData, defaultData)
                    childCues.Item(i).setCueData(resultData)
                End If

                'Snapshots for effects. Effects super ease to their locations, which means syncing them is quick and easy.
                childCues.Item(i).setEffectSnapshot(prevEffectData)

                ' rebuilding is cleared only after a device pass, so an effects-only pass leaves
                ' flagged cues for the worker.
                If Not effectsOnly Then
                    childCues.Item(i).rebuilding = False
                End If

                'If the transport is within this range, force an update.
                'This will update the device manager to the current cue settings,'This should eliminate the occasional errors where the transport-set is not quite accurate.
                If TimeHandler.time >= childCues.Item(i).getStartTime(False) And TimeHandler.time <= (childCues.Item(i).getLength + childCues.Item(i).getStartTime(False)) Then
                    If Not effectsOnly AndAlso Not showManager.transport.bCrossfading Then
                        showManager.transport.setPosition(TimeHandler.time, False, True, True)
                    End If
                End If
            End If
        Next
        ' Raised once per pass, on whichever thread ran the pass.
        RaiseEvent UpdateEffectInterfaces()
    End Sub

    ''' <summary>
    ''' Works in place on snapshot. Attributes whose value equals the default for the same group and
    ''' attribute type are removed, and a group left with no attributes is dropped. Groups with no
    ''' entry in defaults keep all their attributes. The outer loop runs backwards so RemoveAt is
    ''' safe.
    ''' </summary>
    Private Sub cullDefaults(snapshot As List(Of GroupData), defaults As List(Of GroupData))
        'Remove all default data from the snapshot, to reduce the amount of extraneous data being passed through
        For i As Integer = snapshot.Count - 1 To 0 Step -1
            'group
            For ii As Integer = 0 To defaults.Count - 1
                'device
                If defaults(ii).groupID = snapshot(i).groupID Then
                    For iii As Integer = snapshot(i).attributes.getAttributeCount - 1 To 0 Step -1
                        If snapshot(i).attributes.getAttributeByIndex(iii).value = defaults(ii).attributes.getAttribute(snapshot(i).attributes.getAttributeByIndex(iii).type).value Then
                            snapshot(i).attributes.removeAttributeByIndex(iii)
                        End If
                    Next
                End If
            Next
            If snapshot(i).attributes.getAttributeCount = 0 Then
                snapshot.RemoveAt(i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks the group tree depth first, each parent before its children. Each group whose shadows
    ''' hold at least one attribute is added to output with its id and name.
    ''' </summary>
    Private Sub getShadows(g As Group, output As List(Of GroupData))
        Dim num As Integer = g.getChildCount()
        Dim attributes As New GroupData(g.getTypeList(), True)
        attributes.groupID = g.getID
        attributes.attributes = g.getShadows
        attributes.groupName = g.getName
        If attributes.attributes.getAttributeCount > 0 Then
            output.Add(attributes)
        End If
        For i As Integer = 0 To num - 1
            getShadows(g.getChild(i), output)
        Next
    End Sub

    ''' <summary>
    ''' Sorts c's children by time, lays them end to end from 0 in that order, and sets c's length
    ''' to their total; nested lists are refactored first so their lengths are current. Returns True
    ''' if the child order changed here or in any nested list. Markers with relative positioning
    ''' keep their offset from the cue they fell in.
    ''' </summary>
    Public Function refactorCues(c As Cue) As Boolean
        'Refactored cues are cues that were detected to have moved. This process will determine the new start time of cues
        'based on the moved cues location
        Dim priorGuidList As List(Of Guid) = c.getChildrenGUIDS
        Dim previousMarkerCue As New List(Of Cue)
        Dim markerDeltaFrom As New List(Of Double)

        ' Before anything moves, each marker records the last cue starting at or before it and its
        ' offset from that cue. A marker before every cue stores its absolute time and is not
        ' moved later.
        For i As Integer = 0 To showManager.markers.Count - 1
            Dim cList As New List(Of Cue)
            ' Markers are resolved against the top-level list even when c is a nested list.
            showManager.cues.getCueAtTime(showManager.markers.Item(i).getTime, cList)
            If cList.Count > 0 Then
                previousMarkerCue.Add(cList.Item(cList.Count - 1))
                markerDeltaFrom.Add(showManager.markers.Item(i).getTime - cList.Item(cList.Count - 1).getStartTime(False))
            Else
                previousMarkerCue.Add(Nothing)
                markerDeltaFrom.Add(showManager.markers.Item(i).getTime)
            End If
        Next

        'Refactoring of cues. Finds cues that aren't in order.
        c.sortChildrenByTime()
        Dim postGuidList As List(Of Guid) = c.getChildrenGUIDS

        Dim moved As Boolean = False
        ' Only a change of order counts as a move. Rewritten start times do not, so a length
        ' change shifts later cues but still returns False.
        If Not priorGuidList.SequenceEqual(postGuidList) Then
            moved = True
        End If

        Dim startTime As Double = 0
        ' For example, lengths 5, 3 and 4 give starts 0, 5 and 8 and a list length of 12.
        For i As Integer = 0 To c.getChildCount - 1
            Dim kc As Cue
            If i = 0 Then
                kc = c.getChild(0)
                kc.setStartTime(0, False)
            Else
                c.getChild(i).setStartTime(startTime, False)
                kc = c.getChild(i)
            End If

            'recursion check. Important to do the length check here
            If c.getChild(i).getChildCount > 0 Then
                ' The recursive call sets the nested list's length, which has to happen before
                ' kc.getLength is added below.
                If refactorCues(c.getChild(i)) Then
                    moved = True
                End If
            End If

            startTime = startTime + kc.getLength

            ' With no children the loop does not run, and c keeps its previous length.
            If i = c.getChildCount - 1 Then
                c.setLength(startTime)
            End If
        Next

        'Shift markers that attach to the cuelist
        For i As Integer = 0 To showManager.markers.Count - 1
            If showManager.markers.Item(i).relativePositioning Then
                If Not previousMarkerCue.Item(i) Is Nothing Then
                    ' The new time is the anchor cue's new start plus the recorded offset; an
                    ' offset of 2 from a cue moved to 15 puts the marker at 17.
                    showManager.markers.Item(i).setTime(previousMarkerCue.Item(i).getStartTime(False) + markerDeltaFrom.Item(i))
                End If
            End If
        Next
        Return moved
    End Function

    ''' <summary>
    ''' Puts the groups into the state the list has at time t. Defaults merged with the previous
    ''' cue's data form the source, the current cue's tracking or cue data forms the target, and the
    ''' two are crossfaded at the eased fade ratio. Nothing happens before the first cue.
    ''' </summary>
    Public Sub LoadGroupsFromTime(t As Double)
        Dim allCues As New List(Of Cue)
        showManager.cues.getCueAtTime(t, allCues)
        Dim previousCueData As New List(Of GroupData)
        If allCues.Count > 0 Then
            Dim cueIndex As Integer = allCues.Count - 1
            Dim [overrides] As List(Of GroupData)
            Dim ratio As Double = 1.0
            Dim defaults As New List(Of GroupData)
            showManager.groups.getDefaults(defaults)
            If allCues.Item(cueIndex).getTracking = True Then
                [overrides] = allCues.Item(cueIndex).getTrackingData
            Else
                [overrides] = allCues.Item(cueIndex).getCueData
            End If

            If allCues.Count > 1 Then
                previousCueData = allCues.Item(allCues.Count - 2).getCueData
            Else
                previousCueData = showManager.cues.getCueData
            End If

            ' Fade-in: ratio = (t - start) / fadeIn, so start 10, fadeIn 4 and t 11 give 0.25.
            ' Fade-out starts at start + length - fadeOut: start 10, length 20 and fadeOut 5 put
            ' it at 25, and t 27 gives 1 - 2/5 = 0.6. Between the two windows the ratio stays at
            ' 1.
            If allCues.Item(cueIndex).getFadeIn > 0 And allCues.Item(cueIndex).getStartTime(False) + allCues.Item(cueIndex).getFadeIn > t Then
                ratio = (t - allCues.Item(cueIndex).getStartTime(False)) / allCues.Item(cueIndex).getFadeIn
            ElseIf allCues.Item(cueIndex).getFadeOut > 0 And t > allCues.Item(cueIndex).getStartTime(False) + allCues.Item(cueIndex).getLength - allCues.Item(cueIndex).getFadeOut Then
                Dim proc As Double = allCues.Item(cueIndex).getStartTime(False) + allCues.Item(cueIndex).getLength - allCues.Item(cueIndex).getFadeOut
                ratio = 1 - ((t - proc) / allCues.Item(cueIndex).getFadeOut)
            End If
            ' Past the end of a fading-out cue the ratio goes negative and is clamped to 0 here.
            If ratio < 0 Then : ratio = 0 : End If
            ' mergeGroupData writes into defaults and returns it.
            Dim mergedData As List(Of GroupData) = mergeGroupData(defaults, previousCueData)
            ' Passes False here, whereas groupValuesFromTime and BuildSnapshots pass True and then
            ' read the result back as shadows.
            showManager.groups.crossfadeGroups(mergedData, [overrides], Common.Ease(ratio), t, False)
        End If
    End Sub

    ''' <summary>
    ''' Overlays groupsB on groupsA in place and returns groupsA. Matching groups take B's attribute
    ''' values at time 0; existing attributes are also marked track, while attributes added from B
    ''' are not. Groups found only in B are cloned and appended.
    ''' </summary>
    Private Function mergeGroupData(groupsA As List(Of GroupData), groupsB As List(Of GroupData)) As List(Of GroupData)
        For ii As Integer = 0 To groupsB.Count - 1
            Dim found As Boolean = False
            For i As Integer = 0 To groupsA.Count - 1
                ' Only the first group in A with the same id is updated.
                If groupsA.Item(i).groupID = groupsB.Item(ii).groupID Then
                    For j As Integer = 0 To groupsB.Item(ii).attributes.getAttributeCount - 1
                        Dim targetAttribute As AttributeData = groupsB.Item(ii).attributes.getAttributeByIndex(j)
                        If groupsA.Item(i).attributes.containsAttribute(targetAttribute.type) Then
                            groupsA.Item(i).attributes.getAttribute(targetAttribute.type).setValue(targetAttribute.value, 0.0)
                            groupsA.Item(i).attributes.getAttribute(targetAttribute.type).track = True
                        Else
                            groupsA.Item(i).attributes.addAttribute(targetAttribute.type)
                            groupsA.Item(i).attributes.getAttributeByIndex(groupsA.Item(i).attributes.getAttributeCount - 1).setValue(targetAttribute.value, 0.0)
                        End If
                    Next
                    found = True
                    Exit For
                End If
            Next
            If Not found Then
                groupsA.Add(DirectCast(groupsB.Item(ii).Clone, GroupData))
            End If
        Next
        Return groupsA
    End Function

    ''' <summary>
    ''' Uses the same ratio and crossfade as LoadGroupsFromTime, but crossfades with True and
    ''' returns the resulting shadow data. Returns Nothing when no cue has started by t.
    ''' </summary>
    Public Function groupValuesFromTime(t As Double) As List(Of GroupData)
        Dim allCues As New List(Of Cue)
        showManager.cues.getCueAtTime(t, allCues)
        Dim previousCueData As New List(Of GroupData)
        Dim [shadows] As New List(Of GroupData)
        If allCues.Count > 0 Then
            Dim cueIndex As Integer = allCues.Count - 1
            Dim overridesArray As List(Of GroupData)
            Dim ratio As Double = 1.0
            Dim defaults As New List(Of GroupData)
            showManager.groups.getDefaults(defaults)
            If allCues.Item(cueIndex).getTracking = True Then
                overridesArray = allCues.Item(cueIndex).getTrackingData
            Else
                overridesArray = allCues.Item(cueIndex).getCueData
            End If

            If allCues.Count > 1 Then
                previousCueData = allCues.Item(allCues.Count - 2).getCueData
            Else
                previousCueData = showManager.cues.getCueData
            End If

            If allCues.Item(cueIndex).getFadeIn > 0 And allCues.Item(cueIndex).getStartTime(False) + allCues.Item(cueIndex).getFadeIn > t Then
                ratio = (t - allCues.Item(cueIndex).getStartTime(False)) / allCues.Item(cueIndex).getFadeIn
            ElseIf allCues.Item(cueIndex).getFadeOut > 0 And t > allCues.Item(cueIndex).getStartTime(False) + allCues.Item(cueIndex).getLength - allCues.Item(cueIndex).getFadeOut Then
                Dim proc As Double = allCues.Item(cueIndex).getStartTime(False) + allCues.Item(cueIndex).getLength - allCues.Item(cueIndex).getFadeOut
                ratio = 1 - ((t - proc) / allCues.Item(cueIndex).getFadeOut)
            End If
            If ratio < 0 Then : ratio = 0 : End If
            Dim mergedData As List(Of GroupData) = mergeGroupData(defaults, previousCueData)
            showManager.groups.crossfadeGroups(mergedData, overridesArray, Common.Ease(ratio), t, True)

            'Get overrides and shadows
            showManager.groupManager.getShadowData(showManager.groups, [shadows])
            Return [shadows]

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Pushes a palette's current values into every cue list, then requests a rebuild with no cue.
    ''' The re-time block is skipped, updateSnapshots flags no cues itself, and the worker rebuilds
    ''' devices from an already flagged cue plus the effects of every list. An unknown id does
    ''' nothing.
    ''' </summary>
    Public Sub UpdateCuePaletteData(pID As Guid)
        Dim palette As palette = showManager.palettes.findPaletteByID(pID)
        If Not IsNothing(palette) Then
            For i As Integer = 0 To showManager.data.Count - 1
                'Look for groups with this palette
                showManager.data.Item(i).cues.updatePaletteValues(palette)
            Next
            updateSnapshots(Nothing, True, True, True, True)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same fade windows as LoadGroupsFromTime, returned without easing. Outside both
    ''' windows, and before the first cue, it returns 0.0.
    ''' </summary>
    Public Function getFadeFactor(t As Double) As Double
        'Return the current fade factor based on time. Mainly used for effects interpolation
        Dim allCues As New List(Of Cue)
        showManager.cues.getCueAtTime(t, allCues)
        If allCues.Count > 0 Then
            Dim cueIndex As Integer = allCues.Count - 1
            If allCues.Item(cueIndex).getFadeIn > 0 And allCues.Item(cueIndex).getStartTime(False) + allCues.Item(cueIndex).getFadeIn > t Then
                Return (t - allCues.Item(cueIndex).getStartTime(False)) / allCues.Item(cueIndex).getFadeIn
            ElseIf allCues.Item(cueIndex).getFadeOut > 0 And t > allCues.Item(cueIndex).getStartTime(False) + allCues.Item(cueIndex).getLength - allCues.Item(cueIndex).getFadeOut Then
                Dim proc As Double = allCues.Item(cueIndex).getStartTime(False) + allCues.Item(cueIndex).getLength - allCues.Item(cueIndex).getFadeOut
                Return 1 - ((t - proc) / allCues.Item(cueIndex).getFadeOut)
            End If
        End If
        Return 0.0
    End Function

    ''' <summary>
    ''' Affects only cues created afterwards by addCue.
    ''' </summary>
    Public Sub cueTypeChanged(type As Cue.cueTypes)
        lastCueType = type
    End Sub

    ''' <summary>
    ''' The id is not checked against the active effects; it is consumed when a cue is added or
    ''' updated.
    ''' </summary>
    Public Sub addKillEffect(g As Guid)
        killEffectList.Add(g)
    End Sub


    ''' <summary>
    ''' Resets the groups and loads a cue as live overrides. Its tracking data (cumulative False) or
    ''' its cue data (cumulative True) is applied as the base and its palettes are re-added. The
    ''' optional add layer then goes on top with its own palettes, and preOutput is called last.
    ''' </summary>
    Public Sub loadTracking(c As Cue, Optional add As List(Of GroupData) = Nothing, Optional cumulative As Boolean = False)
        showManager.groups.clearAttributes()
        showManager.groups.clearTracking()
        showManager.groups.clearOverrides(True)

        Dim start As Double = c.getStartTime(False)
        Dim cueData As List(Of GroupData)


        If cumulative = False Then : cueData = c.getTrackingData : Else : cueData = c.getCueData : End If

        If cueData.Count > 0 Then
            For Each groupData As GroupData In cueData
                For i As Integer = 0 To groupData.attributes.getAttributeCount - 1
                    ' Each tracked attribute's value list is collapsed to its current value at
                    ' time 0, which drops keyframed values in the GroupData being loaded.
                    If groupData.attributes.getAttributeByIndex(i).track Then
                        For u As Integer = 0 To groupData.attributes.getAttributeByIndex(i).values.Count - 1
                            Dim temp1 As Integer = groupData.attributes.getAttributeByIndex(i).value
                            groupData.attributes.getAttributeByIndex(i).values.Clear()
                            groupData.attributes.getAttributeByIndex(i).setValue(temp1, 0.0)
                        Next
                    End If
                Next
                ' False for the base layer, True for the add layer below.
                showManager.groups.setOverridesByID(groupData.attributes, groupData.groupID, False)
            Next
        Else
            showManager.groups.clearOverrides(True)
        End If
        For Each groupData As GroupData In cueData
            If groupData.palettes.Count > 0 Then
                Dim group As Group = showManager.groups.findByID(groupData.groupID)
                For i As Integer = 0 To groupData.palettes.Count - 1
                    ' Empty palette ids are skipped.
                    If groupData.palettes.Item(i) <> Guid.Empty Then
                        group.addPalette(groupData.palettes.Item(i))
                    End If
                Next
            End If
        Next

        If Not IsNothing(add) Then 'Shadows
            For Each groupData As GroupData In add
                For i As Integer = 0 To groupData.attributes.getAttributeCount - 1
                    If groupData.attributes.getAttributeByIndex(i).track Then
                        For u As Integer = 0 To groupData.attributes.getAttributeByIndex(i).values.Count - 1
                            Dim temp1 As Integer = groupData.attributes.getAttributeByIndex(i).value
                            groupData.attributes.getAttributeByIndex(i).values.Clear()
                            groupData.attributes.getAttributeByIndex(i).setValue(temp1, 0.0)
                        Next
                    End If
                Next
                showManager.groups.setOverridesByID(groupData.attributes, groupData.groupID, True)
            Next
            For Each groupData As GroupData In add
                Dim group As Group = showManager.groups.findByID(groupData.groupID)
                For i As Integer = 0 To groupData.palettes.Count - 1
                    If groupData.palettes.Item(i) <> Guid.Empty Then
                        group.addPalette(groupData.palettes.Item(i))
                    End If
                Next
            Next
        End If
        showManager.groups.preOutput()
    End Sub

    ''' <summary>
    ''' Replaces the keyframes of effect id with keys, in every cue's effect list and effect
    ''' snapshot. In the effect list only the first match per cue is changed, while in the snapshot
    ''' every match is. A missing keyframe list is created and stored back into the entry before it
    ''' is filled.
    ''' </summary>
    Public Sub updateKeyframes(id As Guid, keys As List(Of effectKeyframe))
        Dim cList As New List(Of Cue)
        ' A very large time is passed so getCueAtTime collects the cues of the whole top-level
        ' list.
        showManager.cues.getCueAtTime(99999999.0, cList)
        For y As Integer = 0 To cList.Count - 1
            Dim effectBlocks As List(Of EffectData) = cList.Item(y).getEffects
            For i As Integer = 0 To effectBlocks.Count - 1
                If effectBlocks.Item(i).id = id Then

                    'Reset the effects keyframe block
                    If IsNothing(effectBlocks.Item(i).keyframes) Then
                        Dim nb As EffectData = effectBlocks.Item(i)
                        nb.keyframes = New List(Of effectKeyframe)
                        effectBlocks.Item(i) = nb
                    Else
                        effectBlocks.Item(i).keyframes.Clear()
                    End If

                    'Load in all of the keyframes
                    For Each k As effectKeyframe In keys
                        effectBlocks.Item(i).keyframes.Add(k)
                    Next
                    Exit For
                End If
            Next
            ' The lists are handed back through setEffects and setEffectSnapshot for every cue,
            ' whether or not a match was found.
            cList.Item(y).setEffects(effectBlocks)

            'Also reference the cue effect snapshot
            Dim effectBlocksSnapshot As List(Of EffectData) = cList.Item(y).getEffectSnapshotData
            For i As Integer = 0 To effectBlocksSnapshot.Count - 1
                If effectBlocksSnapshot.Item(i).id = id Then
                    'Reset the effects keyframe block
                    If IsNothing(effectBlocksSnapshot.Item(i).keyframes) Then
                        Dim nb As EffectData = effectBlocksSnapshot.Item(i)
                        nb.keyframes = New List(Of effectKeyframe)
                        effectBlocksSnapshot.Item(i) = nb
                    Else
                        effectBlocksSnapshot.Item(i).keyframes.Clear()
                    End If

                    For Each k As effectKeyframe In keys
                        effectBlocksSnapshot.Item(i).keyframes.Add(k)
                    Next
                End If
            Next
            cList.Item(y).setEffectSnapshot(effectBlocksSnapshot)
        Next
    End Sub
End Class
