' Drives show playback time on a BackgroundWorker loop that runs from construction until Dispose.
' While isPlaying is true, the loop advances time by the elapsed clock scaled by BPM/120, or jumps
' to a pending nextTime, by calling setPosition. The same setPosition is used for seeks, nudges
' and scrubs from outside the loop. setPosition keeps audio tracks in step, fires markers, tracks
' the active cue and stops at hold cues. It then loads or crossfades group values, loads effects,
' sends MIDI Show Control timecode and raises updatePanelTimes. The UI thread and the worker share
' the playing flag (under a lock) and fields such as nextTime, playReversed and the crossfade
' state.
Imports System.ComponentModel
Imports System.Threading

Public Class TransportControls
    ''' <summary>
    ''' Read and written only through isPlaying, under syncObject, because the worker thread polls
    ''' it.
    ''' </summary>
    Private isCurrentlyPlaying As Boolean = False
    Private syncObject As New Object
    Private showManager As ShowData
    ''' <summary>
    ''' -1 means no jump is pending. Any other value is a target the worker jumps to, with force, on
    ''' its next tick.
    ''' </summary>
    Private nextTime As Double = -1
    Public bCrossfading As Boolean = False
    ''' <summary>
    ''' Live group values captured when a crossfade starts. crossfadeToTime fades from these values.
    ''' </summary>
    Public startCrossfadeData As New List(Of GroupData)

    Private WithEvents timeManager As New BackgroundWorker
    Private crossFadeCue As Cue = Nothing
    ''' <summary>
    ''' Set when playback has stopped on a hold cue. While it is set, setPosition pins time just
    ''' after lastCue's start.
    ''' </summary>
    Private bHoldCue As Boolean
    ''' <summary>
    ''' The cue last treated as current. It is compared by ID to detect when the active cue changes.
    ''' </summary>
    Private lastCue As Cue
    Private newCue As Boolean
    ''' <summary>
    ''' When true, the worker moves time backwards and pauses all audio.
    ''' </summary>
    Private playReversed As Boolean
    Public Sub New(ByVal sm As ShowData)
        Me.showManager = sm
        timeManager.WorkerSupportsCancellation = True
        timeManager.RunWorkerAsync()
    End Sub
    ''' <summary>
    ''' Only requests cancellation. The loop checks CancellationPending on each pass, so it exits
    ''' after its current sleep.
    ''' </summary>
    Public Sub Dispose()
        timeManager.CancelAsync()
    End Sub
    Public Property isPlaying As Boolean
        Get
            Dim returnValue As Boolean
            SyncLock syncObject
                returnValue = isCurrentlyPlaying
            End SyncLock
            Return returnValue
        End Get
        Set(ByVal value As Boolean)
            SyncLock syncObject
                isCurrentlyPlaying = value
            End SyncLock
        End Set
    End Property
    Public Sub startPlayback()
        isPlaying = True
    End Sub
    Public Sub stopPlayback()
        isPlaying = False
    End Sub
    ''' <summary>
    ''' Stopped: starts playing in reverse. Playing in reverse: stops. Playing forward: keeps
    ''' playing and only flips the direction. No api callbacks are made here.
    ''' </summary>
    Public Sub ReversePause()
        If Not isPlaying Then
            startPlayback()
        Else
            If playReversed Then
                stopPlayback()
            End If
        End If
        playReversed = True
    End Sub
    ''' <summary>
    ''' Mirrors ReversePause. Pressing it while playing in reverse switches to forward without
    ''' stopping.
    ''' </summary>
    Public Sub PlayPause()
        If Not isPlaying Then
            startPlayback()
            showManager.api.onPlaybackStart()
        Else
            If Not playReversed Then
                stopPlayback()
                showManager.api.onPlaybackStop()
            End If
        End If
        playReversed = False
    End Sub
    ''' <summary>
    ''' Uses the default fromEvent=True, so audio is repositioned only while playing, and the jump
    ''' is recorded in nextTime.
    ''' </summary>
    Public Sub nudgeTime(amount As Double)
        Dim newTime As Double = TimeHandler.time + amount
        setPosition(newTime, False)
    End Sub
    Public Sub nextCue()
        Dim currCue As New List(Of Cue)
        ' Looks 1 ms back unless at or before zero. The last cue found is taken as current; with
        ' no current cue the search starts from the current time.
        If TimeHandler.time > 0 Then
            showManager.cues.getCueAtTime(TimeHandler.time - 0.001, currCue)
        Else
            showManager.cues.getCueAtTime(TimeHandler.time, currCue)
        End If
        Dim nextCue As New List(Of Cue)
        If currCue.Count > 0 Then
            showManager.cues.getNextCue(currCue.Item(currCue.Count - 1).getStartTime, nextCue)
        Else
            showManager.cues.getNextCue(TimeHandler.time, nextCue)
        End If
        ' Only the first cue returned is used, and it is reached by crossfade rather than by a
        ' cut.
        If nextCue.Count > 0 Then
            startCueCrossfade(nextCue(0))
        End If
    End Sub
    Public Sub PreviousCue()
        Dim currCue As New List(Of Cue)
        showManager.cues.getCueAtTime(TimeHandler.time - 0.001, currCue)
        ' Needs at least two cues active just before the current time; the second-to-last is taken
        ' as the previous cue. With one or none, nothing happens.
        If currCue.Count > 1 Then
            startCueCrossfade(currCue(currCue.Count - 2))
        End If
    End Sub
    ''' <summary>
    ''' fromEvent is True for calls from outside the loop and False for the worker's ticks. force
    ''' skips the unchanged-time check; the worker uses it for pending jumps.
    ''' </summary>
    Public Sub setPosition(t As Double, scrubbing As Boolean, Optional ByVal fromEvent As Boolean = True, Optional ByVal force As Boolean = False)
        ' An unchanged time without force does nothing at all, including no timecode.
        If Not TimeHandler.time = t Or force Then

            ' Only outside calls resync audio here. On normal ticks the worker loop starts and
            ' pauses tracks itself.
            If fromEvent Or force Then
                If scrubbing Or isPlaying Then
                    For Each audio In showManager.audioTracks
                        Dim primaryIn As Double = audio.getIn
                        Dim primaryLength As Double = audio.getLength
                        ' Example: in 5, length 60. At t=20 the track seeks to 15. At t=70 it is
                        ' rewound to 0 and paused. Both bounds are strict.
                        If primaryIn < t And primaryLength + primaryIn > t Then
                            audio.setPosition(t - primaryIn)
                        Else
                            audio.setPosition(0, False)
                            audio.Pause()
                        End If
                    Next
                End If
                ' A jump made while stopped always replaces nextTime. While playing, an earlier
                ' pending target is kept.
                If Not isPlaying Or nextTime = -1 Then
                    nextTime = t
                End If
            End If
            'setPosition is being called constantly from public API, need to see if we need to process commands
            If scrubbing Or isPlaying Then
                Try
                ' Markers in the window (current time, t] fire only if the step is under 0.3 s.
                ' From 10.0 to 10.01, a marker at 10.005 fires; a seek from 10 to 20 fires none.
                ' Time is set to t before each Process call.
                SyncLock showManager.markers
                    Dim windowStart As Double = TimeHandler.time
                    For Each marker In showManager.markers
                        Dim markerTime As Double = marker.getTime
                        If markerTime > windowStart And markerTime <= t Then 'marker should be processed
                            If t - windowStart < 0.3 Then
                                TimeHandler.time = t
                                Try
                                    marker.Process()
                                Catch ex As Exception
                                    Log.logError(ex.Message, ex.StackTrace)
                                End Try
                            End If
                        End If
                    Next
                End SyncLock
                Catch ex As Exception
                    Log.logError(ex.Message, ex.StackTrace)
                End Try
            End If

            Dim starttime As DateTime = DateTime.Now
            Dim onCues As New List(Of Cue)
            'active cue markers
            showManager.cues.getCueAtTime(t, onCues)

            If onCues.Count > 0 Then

                If IsNothing(lastCue) Then
                    lastCue = onCues.Item(onCues.Count - 1)
                End If
                ' t is past the current cue's end. audioEndTime becomes the latest in+length over
                ' all tracks, or stays 0 if there are none.
                If onCues.Item(onCues.Count - 1).getStartTime + onCues.Item(onCues.Count - 1).getLength < t Then ' past last cue
                    Dim audioEndTime As Double
                    For i = 0 To showManager.audioTracks.Count - 1
                        If audioEndTime < showManager.audioTracks(i).getLength + showManager.audioTracks(i).getIn Then
                            audioEndTime = showManager.audioTracks(i).getLength + showManager.audioTracks(i).getIn
                        End If
                    Next
                    ' Example: cue 0–30, audio ends at 25, t=31: playback stops and t snaps to
                    ' 29.99999. If the audio ended at 40 and t=41, t snaps to 40.
                    If bHoldCue Or (t > audioEndTime And Not bCrossfading) Then
                        stopPlayback()
                        ' Last marker ends after the audio, snap to its end
                        If (onCues.Item(onCues.Count - 1).getStartTime + onCues.Item(onCues.Count - 1).getLength > audioEndTime) Then
                            t = onCues.Item(onCues.Count - 1).getStartTime + onCues.Item(onCues.Count - 1).getLength - 0.00001
                        Else
                            'snap to end of audio
                            t = audioEndTime
                        End If
                    End If
                    newCue = True
                    bHoldCue = False
                Else
                    ' The active cue changed. A hold cue stops playback only on a worker tick
                    ' while playing with no pending jump. It is skipped when reversing out of a
                    ' Follow cue.
                    If lastCue.getID <> onCues.Item(onCues.Count - 1).getID Then
                        newCue = True
                        If isPlaying And Not fromEvent And nextTime = -1 Then
                            If onCues.Item(onCues.Count - 1).getCueType = Cue.cueTypes.Hold And Not bHoldCue Then
                                If Not (lastCue.getCueType = Cue.cueTypes.Follow And playReversed) Then
                                    If playReversed Then
                                        ' Reversed playback stops at the hold cue's end, forward
                                        ' playback at its start. Exit Sub then skips output and
                                        ' timecode for this call.
                                        TimeHandler.time = onCues.Item(onCues.Count - 1).getStartTime + onCues.Item(onCues.Count - 1).getLength
                                    Else
                                        TimeHandler.time = onCues.Item(onCues.Count - 1).getStartTime
                                    End If
                                    lastCue = onCues.Item(onCues.Count - 1)
                                    stopPlayback()
                                    bHoldCue = True
                                    Exit Sub
                                End If
                            End If
                        End If
                        bHoldCue = False
                        lastCue = onCues.Item(onCues.Count - 1)
                    Else
                        ' Still on the same cue: once t is back within it after a change, newCue
                        ' clears and any hold is released.
                        If onCues.Item(onCues.Count - 1).getStartTime + onCues.Item(onCues.Count - 1).getLength >= t And newCue Then
                            newCue = False
                            lastCue = onCues.Item(onCues.Count - 1)
                            bHoldCue = False
                        End If
                    End If
                End If
                If bHoldCue Then
                    ' While holding, time is pinned 0.00001 past the hold cue's start, whatever t
                    ' was asked for.
                    t = lastCue.getStartTime + 0.00001
                End If
                TimeHandler.time = t
                If Not showManager.groups.isThreadValid Then
                    ' Spins with Thread.Yield until the groups allow this thread, claims them by
                    ' managed thread ID, and releases them with -1 after the load or crossfade.
                    While Not showManager.groups.isThreadValid
                        System.Threading.Thread.Yield()
                    End While
                End If
                showManager.groups.setThreadLock(System.Threading.Thread.CurrentThread.ManagedThreadId)
                If Not bCrossfading Then
                    showManager.cueManager.LoadGroupsFromTime(t)
                Else
                    ' While t is in [start, start+fadeIn) of the target cue, values are faded
                    ' toward those at the fade's end. Outside that range crossfading ends, and
                    ' later calls load group values by time.
                    If t < crossFadeCue.getStartTime + crossFadeCue.getFadeIn And t >= crossFadeCue.getStartTime Then
                        crossfadeToTime(crossFadeCue.getStartTime + crossFadeCue.getFadeIn)
                    Else
                        bCrossfading = False
                    End If
                End If
                showManager.groups.setThreadLock(-1)

                Dim allEffects As List(Of EffectData) = onCues.Item(onCues.Count - 1).getEffectSnapshotData
                Dim onEffectData As New List(Of EffectData)
                For i = 0 To allEffects.Count - 1
                    ' Keeps only effects of the current cue whose start+length is still after t.
                    If t < allEffects(i).start + allEffects(i).length Then
                        onEffectData.Add(allEffects(i))
                    End If
                Next


                Try
                    For i = 0 To onEffectData.Count - 1
                        ' Each effect is loaded in its own Try, so one failure does not stop the
                        ' rest.
                        Try
                            showManager.Effects.loadEffectData(onEffectData(i))
                        Catch ex As Exception
                            Log.logError(ex.Message, ex.StackTrace)
                        End Try
                    Next
                Catch ex As Exception
                    Log.logError(ex.Message, ex.StackTrace)
                End Try
                ' Dead effects are cleared only while t is still within the current cue.
                If onCues.Item(onCues.Count - 1).getStartTime + onCues.Item(onCues.Count - 1).getLength >= t Then
                    showManager.Effects.ClearDeadEffects(onEffectData)
                End If
                showManager.cueManager.killEffectList.Clear()

            End If


            ' These steps run on every changed time, even when no cue is active.
            showManager.groups.preOutput()
            showManager.Effects.updateTime(t)
            Dim tc As MidiShowControl.MSC.timecode
            ' Timecode is always sent at 24 frames per second.
            tc = secondsToTC(t, MidiShowControl.MSC.timecodeType.TwentyFour)
            showManager.msc.SendTimecode(tc)
            RaiseEvent updatePanelTimes(t)
        End If
    End Sub
    ''' <summary>
    ''' Example: 3661.5 s becomes a TimeSpan of 1 h 1 m 1 s 500 ms. The frame count is
    ''' floor(500×24/1000)=12. Hours come from TimeSpan.Hours, so whole days drop out.
    ''' </summary>
    Private Function secondsToTC(ByVal sec As Double, ByVal tcType As MidiShowControl.MSC.timecodeType) As MidiShowControl.MSC.timecode
        Dim tc As MidiShowControl.MSC.timecode
        Dim fr As Double = 24
        Select Case tcType
            Case MidiShowControl.MSC.timecodeType.TwentyFour
                fr = 24
            Case MidiShowControl.MSC.timecodeType.TwentyFive
                fr = 25
            Case MidiShowControl.MSC.timecodeType.SMPTEDropFrame
                fr = 29.97
            Case MidiShowControl.MSC.timecodeType.Thirty
                fr = 30
        End Select
        ' TimeSpan counts 100 ns ticks, so seconds are multiplied by 10,000,000.
        Dim t As TimeSpan = New TimeSpan(10000000 * sec)
        tc.hours = t.Hours
        tc.minutes = t.Minutes
        tc.seconds = t.Seconds
        ' Darn floating point numbers...
        tc.frames = System.Math.Floor(t.Milliseconds * fr / 1000)
        tc.rate = tcType
        Dim f As Double = tc.frames
        Return tc
    End Function
    ''' <summary>
    ''' Unless skipStartValues is set, the current live group values become the fade's starting
    ''' point. nextTime is set 1 ms into the cue, so the worker jumps there with force on its next
    ''' tick.
    ''' </summary>
    Public Sub startCueCrossfade(c As Cue, Optional ByVal skipStartValues As Boolean = False)
        crossFadeCue = c
        bCrossfading = True
        crossfadeStartTime = TimeHandler.time
        If Not skipStartValues Then
            startCrossfadeData.Clear()
            showManager.groupManager.getLiveData(showManager.groups, startCrossfadeData)
        End If
        nextTime = c.getStartTime + 0.001
        If Not isPlaying Then
            startPlayback()
            showManager.api.onPlaybackStart()
        End If
    End Sub
    ''' <summary>
    ''' The outer loop polls about every 33 ms. While playing, the inner loop ticks about every 10
    ''' ms until playback stops or cancellation is requested.
    ''' </summary>
    Private Sub timeManager_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles timeManager.DoWork
        Threading.Thread.CurrentThread.CurrentUICulture = uiElements.us
        Dim milliTimer As New Stopwatch
        Do
            If timeManager.CancellationPending Then
                Exit Do
            End If
            If isPlaying Then
                Dim time As DateTime = DateTime.Now
                Dim lLastTime As Long = time.Ticks
                ' The stopwatch restarts only on a change from Stopped to Playing.
                If TimeHandler.state = TimeHandler.playState.Stopped Then
                    milliTimer.Restart()
                    Dim iStartTime As Double = TimeHandler.time
                End If
                TimeHandler.state = TimeHandler.playState.Playing
                Do
                    If timeManager.CancellationPending Then
                        Exit Do
                    End If
                    Try
                        If isPlaying Then
                            If Not showManager.haltThreads Then
                                Thread.Sleep(10)
                                time = DateTime.Now

                                ' Ticks are 100 ns, so 10,000 ticks is 1 ms. Elapsed seconds are
                                ' scaled by BPM/120. For example, 20 ms at BPM 240 advances time
                                ' by 0.04 s, and BPM 60 plays at half speed.
                                If time.Ticks - lLastTime > 10000 Then  'updating every millisecond
                                    If isPlaying Then
                                        If nextTime = -1 Then

                                            If playReversed Then
                                                ' fromEvent is False here, so hold cues can stop
                                                ' playback on these ticks.
                                                setPosition(TimeHandler.time - (time.Ticks - lLastTime) / 10000000 * (showManager.cues.BPM / 120), False, False)
                                            Else
                                                setPosition(TimeHandler.time + (time.Ticks - lLastTime) / 10000000 * (showManager.cues.BPM / 120), False, False)
                                            End If
                                        Else

                                            Dim pendingTime As Double = nextTime
                                            setPosition(pendingTime, False, False, True)

                                            ' nextTime is cleared only after the jump. During that
                                            ' call it is still set, so a seek or crossfade that
                                            ' lands on a hold cue does not stop there. A jump
                                            ' requested during that call is kept for the next tick.
                                            System.Threading.Interlocked.CompareExchange(nextTime, -1, pendingTime)
                                        End If
                                        ' Advanced only on a tick that moved time, so short
                                        ' intervals add up until they pass 1 ms.
                                        lLastTime = time.Ticks
                                    Else
                                        Exit Do
                                    End If
                                End If

                                ' Forward playback starts tracks whose span covers the current
                                ' time and pauses those past their end. Reverse playback pauses
                                ' every track.
                                For Each audio In showManager.audioTracks
                                    'start Audio
                                    If Not playReversed Then
                                        If Not audio.isPlaying Then
                                            Dim primaryIn As Double = audio.getIn
                                            If primaryIn < TimeHandler.time And audio.getLength + primaryIn > TimeHandler.time Then
                                                audio.setPosition(TimeHandler.time - primaryIn)
                                                audio.Play()
                                            End If
                                        Else
                                            Dim primaryIn = audio.getIn
                                            If audio.getLength + primaryIn < TimeHandler.time Then
                                                audio.Pause()
                                            End If
                                        End If
                                    Else
                                        If audio.isPlaying Then
                                            audio.Pause()
                                        End If
                                    End If
                                Next
                            End If
                        Else
                            Exit Do
                        End If
                    Catch ex As Exception
                        ' Errors are logged and the tick loop keeps running.
                        Log.logError(ex.Message, ex.StackTrace)
                    End Try
                Loop

                ' After leaving the inner loop because of a stop or a cancel, every track is
                ' paused and the state is marked Stopped.
                For Each audio In showManager.audioTracks
                    If audio.isPlaying Then
                        audio.Pause()
                    End If
                Next
                TimeHandler.state = TimeHandler.playState.Stopped
                milliTimer.Stop()


            End If
            Thread.Sleep(33)

        Loop
    End Sub
    Dim crossfadeStartTime As Double
    ''' <summary>
    ''' Fades from startCrossfadeData toward clones of the group values at destinationTime. The fade
    ''' amount comes from getFadeFactor at the current time, with negative values raised to 0.
    ''' Shadows are cleared before the groups are crossfaded.
    ''' </summary>
    Public Sub crossfadeToTime(ByVal destinationTime As Double)
        Dim dataStart As New List(Of GroupData)
        Dim prevData As List(Of GroupData) = showManager.cueManager.groupValuesFromTime(destinationTime)
        For Each gp In prevData
            dataStart.Add(gp.Clone)
        Next
        Dim fadeFactor = showManager.cueManager.getFadeFactor(TimeHandler.time)
        If fadeFactor < 0 Then
            fadeFactor = 0  'first cue has no fade
        End If
        showManager.groups.clearShadows()
        showManager.groups.crossfadeGroups(Me.startCrossfadeData, dataStart, fadeFactor, destinationTime)
    End Sub
    ''' <summary>
    ''' Raised with the final t after any snapping. When the worker calls setPosition, it is raised
    ''' on the worker thread.
    ''' </summary>
    Public Event updatePanelTimes(t As Double)
End Class
