''' <summary>
''' Holds the shared timing, fade, keyframe and playback state of an effect and leaves the
''' per-fixture calculation to subclasses through process. A caller positions the effect with
''' setTime, which derives fade and writes keyframe or override values into
''' EffectInterface.controls. processEffect then calls process, which reads those controls, appends
''' one attribute set per fixture to fixtureData, and returns a rate that advances currentTime.
''' getResult finds each id's entry by its position in Groups, so entries must be appended in Groups
''' order. getEffectSettings snapshots the state into an EffectData structure, and EffectUI holds
''' the named control values that keyframes capture and restore by index.
''' </summary>
Public MustInherit Class Effect
    Public Property Id As System.Guid
    Public Property Name As String
    ''' <summary>
    ''' Start of the effect on the show timeline; setTime measures fades and keyframe times relative
    ''' to it.
    ''' </summary>
    Public effectStart As Double
    Public effectTime As Double
    ''' <summary>
    ''' Length on the timeline; it places the end of the fade-out window and caps which keyframes
    ''' setTime may pick as the later frame.
    ''' </summary>
    Public effectDuration As Double
    Public fromCue As Boolean
    Public bFadeIn As Boolean = True
    Public bfadeOut As Boolean = True
    Public bKeyframes As Boolean
    Public aggregationType As AggregationTypes = AggregationTypes.Cluster
    Public playbackMode As PlaybackModes = PlaybackModes.LoopPlayback
    ''' <summary>
    ''' With Cluster this is how many consecutive fixtures share one computed step; with Group it is
    ''' the number of steps (see NodeEffect.process).
    ''' </summary>
    Public aggregationValue As Integer = 1
    Public colorCode As Color
    Public removeMe As Boolean = False
    ''' <summary>
    ''' Multiplier that setTime recomputes and applies only to the control named influence.
    ''' </summary>
    Public fade As Double = 1
    Public fadeInTime As Double
    Public fadeOutTime As Double

    ''' <summary>
    ''' Live control values that process implementations read; setTime overwrites them from
    ''' keyframes, matched by list index.
    ''' </summary>
    Public EffectInterface As New EffectUI
    Public keyframes As New List(Of effectKeyframe)
    ''' <summary>
    ''' When it holds a controls list, setTime applies it in place of the keyframes.
    ''' </summary>
    Private OverrideKey As New effectKeyframe

    Private _enabled As Boolean
    Public failedEffect As Boolean = False

    ''' <summary>
    ''' Taken from Groups.Count at construction; getResult only returns data when fixtureData holds
    ''' exactly this many entries.
    ''' </summary>
    Public fixtureCount As Integer
    Public currentFixture As Integer
    Public progress As Double
    Public currentTime As Double
    ''' <summary>
    ''' Cycle length that currentTime runs within; progress is currentTime divided by it, and
    ''' subclasses may reset it inside process.
    ''' </summary>
    Public duration As Double = 60
    Public ParentGroups As List(Of System.Guid)
    ''' <summary>
    ''' Fixture ids in the order process fills fixtureData; getResult maps an id to its entry by its
    ''' position in this list.
    ''' </summary>
    Public Groups As New List(Of Guid)
    ''' <summary>
    ''' Per-fixture results, cleared and rebuilt on every processEffect call.
    ''' </summary>
    Protected fixtureData As New List(Of effectAttributes)
    Public effectPath As String

    ''' <summary>
    ''' Supplies the cue BPM that scales playback speed in processEffect.
    ''' </summary>
    Protected Model As ShowData

    ''' <summary>
    ''' Groups receives the list g itself rather than a copy, and fixtureCount is taken from its
    ''' count here.
    ''' </summary>
    Public Sub New(g As List(Of System.Guid), parents As List(Of System.Guid), path As String, name As String, model As ShowData, idVal As System.Guid)
        Me.Groups = g
        Me.fixtureCount = g.Count
        Me.Name = name
        Me.ParentGroups = parents
        Me.Id = idVal
        Me.effectPath = path
        Me.Model = model
    End Sub

    Public Enum AggregationTypes
        Group
        Cluster
    End Enum

    Public Enum PlaybackModes
        LoopPlayback
        BouncePlayback
    End Enum

    ''' <summary>
    ''' The base leaves this empty; PythonEffect overrides it to call the script's endEffect
    ''' function when one is defined.
    ''' </summary>
    Public Overridable Sub endEffect()
        'intended to be overridden
    End Sub

    ''' <summary>
    ''' Derives fade from t, then picks the keyframes around t - effectStart and writes their values
    ''' into EffectInterface.controls; when neither frame has controls, the controls keep their
    ''' previous values.
    ''' </summary>
    Public Sub setTime(t As Double)
        effectTime = t

        'determine fades
        If bFadeIn = True Then
            ' Fade rises linearly from effectStart over fadeInTime: start 10, fadeInTime 4 and t
            ' 11 give 0.25. At or before effectStart it is 0, and with fadeInTime 0 any later t
            ' gives 1.
            If t > effectStart Then
                If t - effectStart < Me.fadeInTime Then
                    fade = ((t - effectStart) / Me.fadeInTime)
                Else
                    fade = 1
                End If
            Else
                fade = 0
            End If
        Else
            fade = 1
        End If


        Dim endTime As Double = effectStart + effectDuration
        ' Inside the last fadeOutTime before endTime this replaces the fade-in result: start 0,
        ' duration 20, fadeOutTime 5 and t 18 give 1 - 3 / 5 = 0.4. With bfadeOut off, the window
        ' yields 1.
        If Me.fadeOutTime > 0 Then
            If t < endTime And t > endTime - Me.fadeOutTime Then
                If bfadeOut Then
                    If t > endTime - Me.fadeOutTime Then
                        fade = 1 - ((t - (endTime - Me.fadeOutTime)) / Me.fadeOutTime)
                    Else
                        fade = 0
                    End If
                Else
                    fade = 1
                End If
            End If
        End If

        'Figure out what frames we need to be interpolating between
        Dim nextFrame As New effectKeyframe
        Dim lastFrame As New effectKeyframe
        ' Sentinel far past any keyframe, so the first later keyframe the scan finds replaces it.
        lastFrame.keyTime = 999999999999
        Dim fadeTime As Double = 0
        ' An override with controls takes precedence. Otherwise keyframes are interpolated when
        ' bKeyframes is set, and without it the first keyframe, if any, acts as a fixed setting.
        If IsNothing(OverrideKey) OrElse IsNothing(OverrideKey.controls) Then
            If Me.bKeyframes Then
                Dim relativeTime As Double = t - effectStart
                ' The scan leaves nextFrame as the latest keyframe before relativeTime (a negative
                ' one clears it) and lastFrame as the earliest after it, up to effectDuration. A
                ' keyframe exactly at relativeTime becomes lastFrame with nextFrame cleared, and
                ' no later keyframe can displace it.
                For i = 0 To keyframes.Count - 1
                    If keyframes(i).keyTime = relativeTime Then
                        nextFrame = Nothing
                        lastFrame = keyframes(i)
                    Else
                        If Not IsNothing(nextFrame) AndAlso keyframes(i).keyTime < relativeTime AndAlso keyframes(i).keyTime >= nextFrame.keyTime Then
                            If keyframes(i).keyTime >= 0 Then
                                nextFrame = keyframes(i)
                            Else
                                nextFrame = Nothing
                            End If
                        End If
                        If keyframes(i).keyTime > relativeTime AndAlso keyframes(i).keyTime < lastFrame.keyTime AndAlso keyframes(i).keyTime <= effectDuration Then
                            lastFrame = keyframes(i)
                        End If
                    End If
                Next
            Else
                nextFrame = Nothing
                If keyframes.Count > 0 Then
                    lastFrame = keyframes(0)
                Else
                    lastFrame = Nothing
                End If
            End If
        Else
            nextFrame = Nothing
            lastFrame = Me.OverrideKey
        End If

        ' Neither frame is usable, so the controls are left as they were.
        If (IsNothing(nextFrame) OrElse IsNothing(nextFrame.controls)) And (IsNothing(lastFrame) OrElse IsNothing(lastFrame.controls)) Then
            Exit Sub
        ElseIf IsNothing(nextFrame) OrElse IsNothing(nextFrame.controls) Then
            ' Only the later, override or fixed frame is usable: its values are copied as they
            ' are, with the control named influence (compared case-insensitively) scaled by fade.
            For i = 0 To Me.EffectInterface.controls.Count - 1
                Dim state As EffectUI.uiElement = Me.EffectInterface.controls(i)
                If state.Name.ToLower = "influence" Then
                    state.Value = lastFrame.controls(i).Value * Me.fade
                Else
                    state.Value = lastFrame.controls(i).Value
                End If
                ' uiElement is a structure, so the modified copy must be written back into the
                ' list.
                Me.EffectInterface.controls(i) = state
            Next
            Exit Sub
        ElseIf IsNothing(lastFrame) OrElse IsNothing(lastFrame.controls) Then
            ' No keyframe lies after relativeTime within effectDuration, so the earlier frame's
            ' values are held.
            For i = 0 To Me.EffectInterface.controls.Count - 1
                Dim state As EffectUI.uiElement = Me.EffectInterface.controls(i)
                If state.Name.ToLower = "influence" Then
                    state.Value = nextFrame.controls(i).Value * Me.fade
                Else
                    state.Value = nextFrame.controls(i).Value
                End If
                Me.EffectInterface.controls(i) = state
            Next
            Exit Sub
        End If

        ' Linear position between the two frames: keyframes at 2 and 6 with relativeTime 3 give
        ' 0.25, so a control going from 0 to 100 becomes 25.
        fadeTime = (Me.effectTime - Me.effectStart - nextFrame.keyTime) / (lastFrame.keyTime - nextFrame.keyTime)

        ' Controls are matched by index, so each keyframe's controls list needs at least as many
        ' entries as EffectInterface, in the same order.
        For i = 0 To Me.EffectInterface.controls.Count - 1
            Dim state As EffectUI.uiElement = Me.EffectInterface.controls(i)
            If state.Name.ToLower = "influence" Then
                state.Value = (nextFrame.controls(i).Value + (lastFrame.controls(i).Value - nextFrame.controls(i).Value) * fadeTime) * fade
            Else
                state.Value = nextFrame.controls(i).Value + (lastFrame.controls(i).Value - nextFrame.controls(i).Value) * fadeTime
            End If
            Me.EffectInterface.controls(i) = state
        Next
    End Sub

    ''' <summary>
    ''' Snapshots the current control values as a keyframe; because uiElement is a structure, later
    ''' control changes do not alter it.
    ''' </summary>
    Public Sub addKeyframe(keyTime As Double)
        Dim k As New effectKeyframe
        k.keyTime = keyTime
        k.controls = New List(Of EffectUI.uiElement)
        For Each e As EffectUI.uiElement In EffectInterface.controls
            k.controls.Add(e)
        Next
        keyframes.Add(k)
    End Sub

    ''' <summary>
    ''' Builds the keyframe from a new list, so later changes to the caller's list do not alter the
    ''' keyframe.
    ''' </summary>
    Public Sub addKeyframe(keyTime As Double, controls As List(Of EffectUI.uiElement))
        Dim k As New effectKeyframe
        k.keyTime = keyTime
        k.controls = New List(Of EffectUI.uiElement)
        For Each e As EffectUI.uiElement In controls
            k.controls.Add(e)
        Next
        keyframes.Add(k)
    End Sub

    ''' <summary>
    ''' setTime applies these values on every call, ignoring the keyframe list, until
    ''' clearOverrideKeyframe removes the override.
    ''' </summary>
    Public Sub setOverrideKeyframe(controls As List(Of EffectUI.uiElement))
        OverrideKey = New effectKeyframe
        OverrideKey.controls = New List(Of EffectUI.uiElement)
        For Each e As EffectUI.uiElement In controls
            OverrideKey.controls.Add(e)
        Next
    End Sub

    Public Sub clearOverrideKeyframe()
        OverrideKey = Nothing
    End Sub

    ''' <summary>
    ''' Moves each keyframe with this id and recaptures the current control values into it;
    ''' updateKeyframeTime only moves it.
    ''' </summary>
    Public Sub updateKeyframe(id As Guid, keyTime As Double)
        For Each k As effectKeyframe In keyframes
            If k.id = id Then
                k.keyTime = keyTime
                k.controls = New List(Of EffectUI.uiElement)
                For Each e As EffectUI.uiElement In EffectInterface.controls
                    k.controls.Add(e)
                Next
            End If
        Next
    End Sub

    Public Sub updateKeyframeTime(id As Guid, keyTime As Double)
        For Each k As effectKeyframe In keyframes
            If k.id = id Then
                k.keyTime = keyTime
            End If
        Next
    End Sub

    ''' <summary>
    ''' Indices at or beyond the count are ignored.
    ''' </summary>
    Public Sub removeKeyframe(index As Integer)
        If index < keyframes.Count Then
            keyframes.RemoveAt(index)
        End If
    End Sub

    Public Sub clearKeyframes()
        keyframes.Clear()
    End Sub

    ''' <summary>
    ''' Returns the live list, so changes made through it alter this effect's keyframes;
    ''' getEffectSettings gives cloned ones instead.
    ''' </summary>
    Public Function getKeyframes() As List(Of effectKeyframe)
        Return keyframes
    End Function

    ''' <summary>
    ''' Builds new lists for controls and groups and clones each keyframe, so adding or removing
    ''' entries in the result leaves this effect's lists unchanged. name takes effectPath, not Name,
    ''' and ParentGroups must not be Nothing.
    ''' </summary>
    Public Function getEffectSettings() As EffectData
        Dim values As New EffectData
        values.controls = New List(Of EffectUI.uiElement)
        For i = 0 To Me.EffectInterface.controls.Count - 1
            values.controls.Add(Me.EffectInterface.controls(i))
        Next
        values.name = Me.effectPath
        values.id = Me.Id
        values.fadeIn = bFadeIn
        values.fadeOut = bfadeOut
        values.fadeInTime = Me.fadeInTime
        values.fadeOutTime = Me.fadeOutTime
        values.useKeyframes = bKeyframes
        values.aggregationType = Me.aggregationType
        values.aggregationValue = Me.aggregationValue
        values.playbackMode = Me.playbackMode
        values.start = Me.effectStart
        values.length = Me.effectDuration
        values.originalGroups = New List(Of System.Guid)
        For Each p As Guid In Me.ParentGroups
            values.originalGroups.Add(p)
        Next
        values.subGroups = New List(Of System.Guid)
        For Each g As Guid In Me.Groups
            values.subGroups.Add(g)
        Next
        values.keyframes = New List(Of effectKeyframe)
        For i = 0 To keyframes.Count - 1
            values.keyframes.Add(keyframes(i).Clone)
        Next
        values.fromCue = Me.fromCue

        Return values
    End Function

    ''' <summary>
    ''' Only an actual change resets currentTime to 0, so enabling or disabling restarts the cycle,
    ''' while assigning the same value keeps the position.
    ''' </summary>
    Public Property enabled() As Boolean
        Get
            Return _enabled
        End Get
        Set(value As Boolean)
            If _enabled <> value Then
                currentTime = 0
                _enabled = value
            End If
        End Set
    End Property

    'Direction of playback
    Private playingForward As Boolean = True

    ''' <summary>
    ''' Advances playback by one tick. process fills fixtureData and returns a rate, which is scaled
    ''' by BPM / 120: at 120 BPM the rate is unchanged and at 60 BPM it is halved.
    ''' </summary>
    Public Sub processEffect()
        If enabled And failedEffect = False Then
            fixtureData.Clear()
            Dim stepSize As Double = process() * (Model.cues.BPM / 120)

            ' Loop wraps past either end: with duration 60, currentTime 59 and step 3 give 62,
            ' stored as 2, and currentTime 1 with step -3 gives 58.
            If playbackMode = PlaybackModes.LoopPlayback Then
                Dim newTime As Double = currentTime + stepSize
                If newTime <= duration And newTime >= 0 Then
                    currentTime += stepSize
                ElseIf newTime < 0 Then
                    currentTime = duration + newTime
                Else
                    currentTime = newTime - duration
                End If
            Else
                ' Bounce mirrors off the ends and flips playingForward: currentTime 59 with step 3
                ' gives 57 and backward play, and stepping back from 1 by 3 gives 3 and forward
                ' play.
                If playingForward = False Then stepSize = -stepSize

                Dim newTime As Double = currentTime + stepSize
                If newTime <= duration And newTime >= 0 Then
                    currentTime += stepSize
                ElseIf newTime < 0 Then
                    currentTime = Math.Abs(stepSize)
                    playingForward = True
                Else
                    currentTime = duration - Math.Abs(stepSize)
                    playingForward = False
                End If
            End If

            ' Fraction of the cycle completed, read by subclasses such as StepEffect.
            progress = currentTime / duration
        Else
            ' Disabled or failed effects still emit one empty attribute set per fixture, so
            ' getResult's count check holds and every id gets an empty result.
            fixtureData.Clear()
            For i As Integer = 0 To fixtureCount - 1
                Dim tempAttributes As New effectAttributes(New List(Of Integer))
                'create empty list
                For j As Integer = 0 To tempAttributes.getAttributeCount - 1
                    tempAttributes.getAttributeByIndex(j).value = 0
                Next
                fixtureData.Add(tempAttributes)
                If currentFixture = fixtureCount - 1 Then
                    currentFixture = 0
                Else
                    currentFixture += 1
                End If
            Next

        End If
    End Sub
    ''' <summary>
    ''' Implementations append entries to fixtureData, one per fixture in Groups order for getResult
    ''' to use them, and return the step to add to currentTime before BPM scaling.
    ''' </summary>
    Protected MustOverride Function process() As Double

    ''' <summary>
    ''' Copies value and blendingMode from the entry at id's position in Groups into a new set; id
    ''' must be in Groups. If fixtureData does not hold exactly fixtureCount entries, an empty set
    ''' is returned, never Nothing.
    ''' </summary>
    Public Function getResult(id As System.Guid) As effectAttributes
        Dim result As effectAttributes = Nothing
        If fixtureData.Count > 0 And fixtureData.Count = fixtureCount Then
            Dim index As Integer = Groups.IndexOf(id)
            Dim typeList As List(Of Integer) = fixtureData(index).getTypeList
            result = New effectAttributes(typeList)
            For j = 0 To result.getAttributeCount - 1
                result.getAttributeByIndex(j).value = fixtureData(index).getAttributeByIndex(j).value
                result.getAttributeByIndex(j).blendingMode = fixtureData(index).getAttributeByIndex(j).blendingMode
            Next
        End If

        If result Is Nothing Then result = New effectAttributes(New List(Of Integer))

        Return result
    End Function
End Class

''' <summary>
''' Snapshot of an effect's settings built by getEffectSettings; assigning the structure shares its
''' list references, so Clone is used to get separate lists.
''' </summary>
Public Structure EffectData
    Public originalGroups As List(Of Guid)
    Public subGroups As List(Of Guid)
    Public name As String
    Public id As Guid
    Public length As Double
    Public start As Double
    Public fadeIn As Boolean
    Public fadeOut As Boolean
    Public fadeInTime As Double
    Public fadeOutTime As Double
    Public useKeyframes As Boolean
    Public aggregationType As Effect.AggregationTypes
    Public aggregationValue As Integer
    Public playbackMode As Effect.PlaybackModes
    Public controls As List(Of EffectUI.uiElement)
    Public keyframes As List(Of effectKeyframe)
    Public parentCue As Cue
    Public effectColor As System.Drawing.Color
    Public fromCue As Boolean

    ''' <summary>
    ''' Display name taken from the path in name: the text after the last backslash, up to the first
    ''' dot, so effects\Strobe.py gives Strobe.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim temp As String = Me.name
        Dim splitstring() As String
        splitstring = temp.Split("\"c)
        temp = splitstring(splitstring.Length - 1)
        Dim temp1() As String = temp.Split("."c)
        temp = temp1(0)
        Return temp
    End Function

    ''' <summary>
    ''' Starts from a full structure copy, which already carries every value field such as start,
    ''' length and the fade times. It then gives controls, both group lists and keyframes new lists;
    ''' keyframe entries are added as they are, without the Clone that getEffectSettings uses.
    ''' </summary>
    Public Function Clone() As EffectData
        Dim effect As EffectData = Me
        effect.controls = New List(Of EffectUI.uiElement)
        For i = 0 To Me.controls.Count - 1
            effect.controls.Add(Me.controls(i))
        Next
        effect.name = Me.name
        effect.id = Me.id
        effect.fadeIn = fadeIn
        effect.fadeOut = fadeOut
        effect.useKeyframes = useKeyframes
        effect.aggregationType = aggregationType
        effect.aggregationValue = aggregationValue
        effect.playbackMode = playbackMode
        effect.parentCue = parentCue
        effect.originalGroups = New List(Of System.Guid)
        For Each p As Guid In Me.originalGroups
            effect.originalGroups.Add(p)
        Next
        effect.subGroups = New List(Of System.Guid)
        For Each g As Guid In Me.subGroups
            effect.subGroups.Add(g)
        Next
        effect.keyframes = New List(Of effectKeyframe)
        For i = 0 To keyframes.Count - 1
            effect.keyframes.Add(keyframes(i))
        Next

        Return effect
    End Function

End Structure

''' <summary>
''' Ordered list of named controls; the order matters because keyframes are applied by index.
''' </summary>
Public Class EffectUI
    Public controls As List(Of uiElement) = New List(Of uiElement)

    Public Sub addControl(name As String, type As uiType, Optional value As Double = 0)
        Dim element As uiElement
        element.Name = name
        element.type = type
        element.Value = value
        controls.Add(element)
    End Sub

    Public Enum uiType
        Fader
        Tempo
        Switch
        Color
    End Enum

    Public Structure uiElement
        Dim Name As String
        Dim type As uiType
        Dim Value As Double
    End Structure

    ''' <summary>
    ''' Exact, case-sensitive match returning the first matching control's value, or 0 when none
    ''' matches, which looks the same as a control set to 0.
    ''' </summary>
    Function getValue(ByVal name As String) As Double
        For Each e As uiElement In Me.controls
            If e.Name = name Then
                Return e.Value
            End If
        Next
        Return 0
    End Function

End Class
