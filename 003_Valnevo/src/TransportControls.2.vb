''' <summary>
''' Drives show playback in time: a background worker, started by the constructor, loops while
''' isPlaying is true and moves the shared timeHandler.time forward or back by elapsed wall-clock
''' time scaled by BPM/120, or jumps to a pending nextTime. Each step goes through setPosition. That
''' routine syncs the audio tracks, fires command markers crossed in a short window, works out the
''' current cue and hold/stop behaviour, loads group values or continues a crossfade, and refreshes
''' effects. It then sends MSC film timecode and raises updatePanelTimes. Cue navigation calls
''' startCueCrossfade, which snapshots live group values and posts a nextTime for the worker to pick
''' up on its next tick. isPlaying is read and written under a lock because both the worker and
''' callers on other threads touch it.
''' </summary>
Public Class transportControls
    Private isCurrentlyPlaying As Boolean = False
    Private syncObject As New Object
    Public Property isPlaying() As Boolean
        Get
            SyncLock (syncObject)
                Return isCurrentlyPlaying
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock (syncObject)
                isCurrentlyPlaying = value
            End SyncLock
        End Set
    End Property

    Private showManager As showData
    ''' <summary>
    ''' Pending jump target in seconds; -1 means none. The worker consumes any other value through a
    ''' forced setPosition and then resets it.
    ''' </summary>
    Private nextTime As Double = -1
    ''' <summary>
    ''' True from startCueCrossfade until setPosition finds time outside crossFadeCue's fade-in
    ''' window.
    ''' </summary>
    Public bCrossfading As Boolean = False
    Private crossFadeCue As cue = Nothing
    ''' <summary>
    ''' Cue seen by the previous setPosition call; cue changes are detected by comparing its ID with
    ''' the current cue's ID.
    ''' </summary>
    Private lastCue As cue
    ''' <summary>
    ''' Set when time passes a cue's end or crosses into a different cue; cleared once time is back
    ''' inside the current cue's span.
    ''' </summary>
    Private newCue As Boolean

    Private playReversed As Boolean
    ''' <summary>
    ''' Group values captured when a crossfade starts; crossfadeToTime uses them as the "from" side.
    ''' </summary>
    Public startCrossfadeData As New List(Of groupData)
    Private WithEvents timeManager As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' True while playback is parked on a Hold cue; setPosition then pins time just after lastCue's
    ''' start.
    ''' </summary>
    Private bHoldCue As Boolean
    Private crossfadeStartTime As Double
    Public Event updatePanelTimes(ByVal t As Double)

    Public Sub New(ByVal sm As showData)
        showManager = sm
        timeManager.WorkerSupportsCancellation = True
        ' The worker runs for the object's whole life and idles, polling about every 33 ms, until
        ' isPlaying becomes true.
        timeManager.RunWorkerAsync()
    End Sub

    Public Sub Dispose()
        ' Cancellation is cooperative: both worker loops check CancellationPending on each pass,
        ' so the worker ends after at most one sleep.
        timeManager.CancelAsync()
    End Sub

    Public Sub startPlayback()
        isPlaying = True
    End Sub

    Public Sub stopPlayback()
        isPlaying = False
    End Sub

    ''' <summary>
    ''' If stopped, starts playing backward. If already playing backward, stops. If playing forward,
    ''' switches direction without stopping. In all three cases playReversed ends up True.
    ''' </summary>
    Public Sub ReversePause()
        If isPlaying = False Then
            startPlayback()
        ElseIf playReversed Then
            stopPlayback()
        End If
        playReversed = True
    End Sub

    ''' <summary>
    ''' Forward counterpart of ReversePause: it stops only when already playing forward, and a
    ''' reversed playback just flips direction. The API is told only about real starts and stops.
    ''' </summary>
    Public Sub PlayPause()
        If isPlaying = False Then
            startPlayback()
            showManager.api.onPlaybackStart()
        ElseIf playReversed = False Then
            stopPlayback()
            showManager.api.onPlaybackStop()
        End If
        playReversed = False
    End Sub

    Public Sub nudgeTime(ByVal amount As Double)
        Dim newTime As Double = timeHandler.time + amount
        ' fromEvent stays at its default True, so a nudge re-syncs audio while playing and, when
        ' stopped, stores the new time as nextTime.
        setPosition(newTime, False)
    End Sub

    Public Sub nextCue()
        Dim playCues As New List(Of cue)
        ' Looking 1 ms back picks the cue running just before the current time; at time 0 or less
        ' no offset is applied, so the lookup never goes below the current time.
        If timeHandler.time > 0 Then
            showManager.cues.getCueAtTime(timeHandler.time - 0.001, playCues)
        Else
            showManager.cues.getCueAtTime(timeHandler.time, playCues)
        End If
        Dim nextCues As New List(Of cue)
        ' The last entry counts as the current cue; with no current cue the search starts from the current time.
        If playCues.Count > 0 Then
            showManager.cues.getNextCue(playCues(playCues.Count - 1).getStartTime(False), nextCues)
        Else
            showManager.cues.getNextCue(timeHandler.time, nextCues)
        End If
        If nextCues.Count > 0 Then
            startCueCrossfade(nextCues(0))
        End If
    End Sub

    ''' <summary>
    ''' With fewer than two entries nothing happens. Otherwise the second-to-last entry is chosen,
    ''' because the last one counts as the current cue.
    ''' </summary>
    Public Sub PreviousCue()
        Dim cueList As New List(Of cue)
        showManager.cues.getCueAtTime(timeHandler.time - 0.001, cueList)
        If cueList.Count > 1 Then
            startCueCrossfade(cueList(cueList.Count - 2))
        End If
    End Sub

    ''' <summary>
    ''' scrubbing forces audio re-sync and marker handling even when stopped. fromEvent is False for
    ''' worker-driven steps, which enables Hold-cue stopping. force runs everything even when t
    ''' equals the current time.
    ''' </summary>
    Public Sub setPosition(ByVal t As Double, ByVal scrubbing As Boolean, Optional ByVal fromEvent As Boolean = True, Optional ByVal force As Boolean = False)
        ' Equal times are ignored unless force is set; the worker's nextTime path passes force so
        ' a jump to the current time still runs.
        If timeHandler.time <> t Or force = True Then
            If fromEvent Or force = True Then
                If scrubbing Or isPlaying = True Then
                    For Each at As AudioProvider In showManager.audioTracks
                        Dim ain As Double = at.getIn()
                        Dim length As Double = at.getLength()
                        ' Example: a track with in 10 s and length 30 s is placed at 15 s for t =
                        ' 25. For t = 45 it is rewound to 0 and paused.
                        If ain < t And length + ain > t Then
                            at.setPosition(t - ain, False)
                        Else
                            at.setPosition(0, False)
                            at.Pause()
                        End If
                    Next
                End If
                ' When stopped, or with no jump pending, t becomes nextTime so the worker starts
                ' from it once playing.
                If isPlaying = False Or nextTime = -1 Then
                    nextTime = t
                End If
            End If
            If scrubbing Or isPlaying Then
                Try

                    SyncLock (showManager.markers)
                        ' Markers fire only inside the window (current time, t] and only for spans
                        ' under 0.3 s, so seeks and backward moves skip them. Time is advanced to
                        ' t before each Process call.
                        Dim windowStart As Double = timeHandler.time
                        For Each c As commandMarker In showManager.markers
                            Dim ct As Double = c.getTime
                            If ct > windowStart And ct <= t Then
                                If t - windowStart < 0.3 Then
                                    'make sure this isn't a jump that should be ignored.
                                    timeHandler.time = t
                                    Try
                                        c.Process()
                                    Catch ex As Exception
                                        log.logError(ex.Message, ex.StackTrace)
                                    End Try
                                End If
                            End If
                        Next
                    End SyncLock
                Catch ex As Exception
                    log.logError(ex.Message, ex.StackTrace)
                End Try

            End If

            Dim newTime As Date = DateTime.Now
            Dim currentCue As New List(Of cue)
            showManager.cues.getCueAtTime(t, currentCue)
            If currentCue.Count > 0 Then
                If IsNothing(lastCue) Then
                    lastCue = currentCue(currentCue.Count - 1)
                End If
                ' The current cue has already ended at t.
                If currentCue(currentCue.Count - 1).getStartTime(False) + currentCue(currentCue.Count - 1).getLength < t Then

                    'Check if this goes beyond the last audio file...
                    Dim audioEndTime As Double
                    ' audioEndTime is the latest in+length over all tracks, 0 when there are none.
                    For i As Integer = 0 To showManager.audioTracks.Count - 1
                        If audioEndTime < showManager.audioTracks(i).getLength + showManager.audioTracks(i).getIn Then
                            audioEndTime = showManager.audioTracks(i).getLength + showManager.audioTracks(i).getIn
                        End If
                    Next

                    ' Stops when holding, or when past the audio end with no crossfade running. It
                    ' then clamps t to whichever is later, the cue end or the audio end. Example:
                    ' cue start 100, length 20, audio ends at 110, giving t = 119.99999.
                    If bHoldCue Or (t > audioEndTime And bCrossfading = False) Then
                        stopPlayback()
                        If currentCue(currentCue.Count - 1).getStartTime(False) + currentCue(currentCue.Count - 1).getLength > audioEndTime Then
                            t = currentCue(currentCue.Count - 1).getStartTime(False) + currentCue(currentCue.Count - 1).getLength - 0.00001
                        Else
                            t = audioEndTime
                        End If
                    End If
                    newCue = True
                    bHoldCue = False
                Else
                    ' Different cue than last time.
                    If lastCue.getID <> currentCue(currentCue.Count - 1).getID Then
                        newCue = True
                        If isPlaying Then

                            If fromEvent = False And nextTime = -1 Then
                                ' During worker-driven playback with no pending jump, entering a
                                ' Hold cue stops playback at its start, or at its end when
                                ' reversed. Leaving a Follow cue backward is exempt. Exit Sub
                                ' skips all output for this step.
                                If (currentCue(currentCue.Count - 1).getCueType = cue.cueTypes.Hold And bHoldCue = False) AndAlso Not (lastCue.getCueType = cue.cueTypes.Follow And playReversed) Then
                                    If playReversed Then
                                        timeHandler.time = currentCue(currentCue.Count - 1).getStartTime(False) + currentCue(currentCue.Count - 1).getLength
                                    Else
                                        timeHandler.time = currentCue(currentCue.Count - 1).getStartTime(False)
                                    End If
                                    lastCue = currentCue(currentCue.Count - 1)
                                    stopPlayback()
                                    bHoldCue = True
                                    Exit Sub
                                End If
                            End If
                        End If

                        bHoldCue = False
                        lastCue = currentCue(currentCue.Count - 1)
                    Else
                        ' Back inside the cue's span after a change, so the change is settled.
                        If currentCue(currentCue.Count - 1).getStartTime(False) + currentCue(currentCue.Count - 1).getLength >= t And newCue = True Then
                            newCue = False
                            lastCue = currentCue(currentCue.Count - 1)
                            bHoldCue = False
                            'Normal control.
                        End If
                    End If
                End If
                If bHoldCue = True Then
                    t = lastCue.getStartTime(False) + 0.00001
                End If
                timeHandler.time = t



                'ok, no group changes.
                'Moving on now wth potentially granular lighting changes...
                If showManager.groups.isThreadValid = False Then
                    Do While showManager.groups.isThreadValid = False
                        System.Threading.Thread.Yield()
                    Loop
                End If
                showManager.groups.setThreadLock(System.Threading.Thread.CurrentThread.ManagedThreadId)
                ' Outside a crossfade, groups load straight from t. Inside crossFadeCue's fade-in
                ' window, the crossfade is recomputed toward the window's end. Anywhere else the
                ' crossfade ends without a load on this step.
                If bCrossfading = False Then
                    showManager.cueManager.LoadGroupsFromTime(t)
                ElseIf t < crossFadeCue.getStartTime(False) + crossFadeCue.getFadeIn And t >= crossFadeCue.getStartTime(False) Then
                    crossfadeToTime(crossFadeCue.getStartTime(False) + crossFadeCue.getFadeIn)
                Else
                    bCrossfading = False
                End If

                showManager.groups.setThreadLock(-1)
                ' Only snapshot effects of the current cue that end after t are loaded. Each load
                ' failure is logged on its own, so the rest still load.
                Dim effects As List(Of EffectData) = currentCue(currentCue.Count - 1).getEffectSnapshotData
                Dim currentEffects As New List(Of EffectData)
                For i As Integer = 0 To effects.Count - 1
                    If t < effects(i).start + effects(i).length Then
                        currentEffects.Add(effects(i))
                    End If
                Next
                Try
                    For i = 0 To currentEffects.Count - 1
                        Try
                            showManager.Effects.loadEffectData(currentEffects(i))
                        Catch ex As Exception
                            log.logError(ex.Message, ex.StackTrace)
                        End Try
                    Next
                Catch ex As Exception
                    log.logError(ex.Message, ex.StackTrace)
                End Try
                ' Dead effects are cleared only while t is within the current cue.
                If currentCue(currentCue.Count - 1).getStartTime(False) + currentCue(currentCue.Count - 1).getLength >= t Then
                    showManager.Effects.ClearDeadEffects(currentEffects)
                End If
                showManager.cueManager.killEffectList.Clear()
            End If

            ' These output steps run for every accepted time change, including when no cue covers
            ' t.
            showManager.groups.preOutput()
            showManager.Effects.updateTime(t)
            Dim tc As New MidiShowControl.MSC.timecode
            tc = secondsToTC(t, MidiShowControl.MSC.timecodeType.Film)
            showManager.msc.SendTimecode(tc)
            RaiseEvent updatePanelTimes(t)
        End If
    End Sub

    ''' <summary>
    ''' TimeSpan takes 10,000,000 ticks per second. Example: 3725.5 s gives 1:02:05 with 500 ms, and
    ''' 500 × 24 / 1000 = 12 frames. Hours come from TimeSpan.Hours, so they wrap at 24.
    ''' </summary>
    Private Function secondsToTC(ByVal sec As Double, ByVal tcType As MidiShowControl.MSC.timecodeType) As MidiShowControl.MSC.timecode
        Dim rate As Double = 24
        Select Case tcType
            Case MidiShowControl.MSC.timecodeType.Film
                rate = 24
            Case MidiShowControl.MSC.timecodeType.EBU
                rate = 25
            Case MidiShowControl.MSC.timecodeType.SMPTE_drop
                rate = 29.97
            Case MidiShowControl.MSC.timecodeType.SMPTE_nondrop
                rate = 30
        End Select
        Dim rt As New MidiShowControl.MSC.timecode
        Dim sp As TimeSpan = New TimeSpan(sec * 10000000)
        rt.hours = sp.Hours
        rt.minutes = sp.Minutes
        rt.seconds = sp.Seconds
        ' Frames come from milliseconds, rounded down, e.g. 0.5 s at 24 fps gives 12.
        rt.frames = Math.Floor(sp.Milliseconds * rate / 1000)
        rt.rate = tcType
        If rt.frames > rate Then
            Debug.Print("error")
        End If
        Return rt
    End Function

    ''' <summary>
    ''' skipStartValues keeps the previous startCrossfadeData snapshot instead of re-reading live
    ''' group values.
    ''' </summary>
    Public Sub startCueCrossfade(ByVal c As cue, Optional ByVal skipStartValues As Boolean = False)
        crossFadeCue = c
        bCrossfading = True
        crossfadeStartTime = timeHandler.time
        If skipStartValues = False Then
            startCrossfadeData.Clear()
            showManager.groupManager.getLiveData(showManager.groups, startCrossfadeData)
        End If
        ' Posts a jump 1 ms past the cue's start, which the worker applies on its next tick;
        ' playback is started if stopped.
        nextTime = c.getStartTime(False) + 0.001
        If isPlaying = False Then
            startPlayback()
            showManager.api.onPlaybackStart()
        End If

    End Sub

    ''' <summary>
    ''' Outer loop polls about 30 times a second. Inner loop runs while playing, sleeping 10 ms per
    ''' pass.
    ''' </summary>
    Private Sub timeManager_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles timeManager.DoWork
        System.Threading.Thread.CurrentThread.CurrentUICulture = uiElements.us
        Dim sw As New Stopwatch
        Do
            If timeManager.CancellationPending Then
                Exit Do
            End If
            If isPlaying Then
                'main playback loop. Tracks time. 


                Dim ticks As Long = DateTime.Now.Ticks
                Dim startTime As Double
                If timeHandler.state = timeHandler.playState.Stopped Then
                    sw.Restart()
                    startTime = timeHandler.time
                End If
                timeHandler.state = timeHandler.playState.Playing
                Do
                    If timeManager.CancellationPending Then
                        Exit Do
                    End If
                    Try


                    If Not isPlaying Then
                        Exit Do
                    End If
                    If Not showManager.haltThreads Then
                        System.Threading.Thread.Sleep(10)
                        Dim t As DateTime = DateTime.Now
                        ' Ticks are 100 ns, so 10000 is 1 ms. Elapsed seconds are scaled by
                        ' BPM/120: 0.012 s real time moves 0.012 s at BPM 120 and 0.006 s at BPM
                        ' 60.
                        If t.Ticks - ticks > 10000 Then
                            If Not isPlaying Then
                                Exit Do
                            End If
                            If nextTime = -1 Then
                                If playReversed Then
                                    setPosition(timeHandler.time - (((t.Ticks - ticks) / 10000000) * (showManager.cues.BPM / 120)), False, False)
                                Else
                                    setPosition(timeHandler.time + (((t.Ticks - ticks) / 10000000) * (showManager.cues.BPM / 120)), False, False)
                                End If

                            Else
                                Dim pendingTime As Double = nextTime
                                setPosition(pendingTime, False, False, True)
                                ' Resets nextTime only if it still holds the consumed value, so a
                                ' jump posted meanwhile by another thread is kept for the next
                                ' tick.
                                System.Threading.Interlocked.CompareExchange(nextTime, -1, pendingTime)
                            End If
                            ticks = t.Ticks
                        End If
                        ' Forward playback starts tracks whose span contains the current time and
                        ' pauses those past their end; reversed playback pauses all audio.
                        For Each at As AudioProvider In showManager.audioTracks
                            If Not playReversed Then
                                If at.isPlaying = False Then
                                    Dim ain As Double = at.getIn
                                    If ain < timeHandler.time And (at.getLength + ain > timeHandler.time) Then
                                        at.setPosition(timeHandler.time - ain, False)
                                        at.Play()
                                    End If
                                Else
                                    Dim audioIn As Double = at.getIn
                                    If at.getLength + audioIn < timeHandler.time Then
                                        at.Pause()
                                    End If
                                End If
                            Else
                                If at.isPlaying Then at.Pause()
                            End If

                        Next

                    End If

                    Catch ex As Exception
                        log.logError(ex.Message, ex.StackTrace)
                    End Try
                Loop
                ' On leaving playback, all audio is paused and the state is marked Stopped, so the
                ' next start restarts the stopwatch.
                For Each at As AudioProvider In showManager.audioTracks
                    If at.isPlaying() Then
                        at.Pause()
                    End If
                Next
                timeHandler.state = timeHandler.playState.Stopped
                sw.Stop()
            End If
            System.Threading.Thread.Sleep(1000 / 30)
        Loop
    End Sub
    ''' <summary>
    ''' Crossfades from startCrossfadeData to cloned group values at destinationTime, weighted by
    ''' cueManager's fade factor at the current time, with negative factors clamped to 0. Shadows
    ''' are cleared first.
    ''' </summary>
    Public Sub crossfadeToTime(ByVal destinationTime As Double)
        Dim startData As New List(Of groupData)
        Dim destinationData As List(Of groupData)
        destinationData = showManager.cueManager.groupValuesFromTime(destinationTime)
        For Each g As groupData In destinationData
            startData.Add(g.Clone)
        Next
        Dim fadeFactor As Double = showManager.cueManager.getFadeFactor(timeHandler.time)
        If fadeFactor < 0 Then
            fadeFactor = 0
        End If
        showManager.groups.clearShadows()
        'Crossfade the groups on both input...

        showManager.groups.crossfadeGroups(startCrossfadeData, startData, fadeFactor, destinationTime, False)
    End Sub
End Class
