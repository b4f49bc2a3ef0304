''' <summary>
''' The running effects' settings, one section per effect: a toggle named after the effect that
''' enables it, the effect's interface controls (EffectsControl), its fade, keyframe, playback and
''' aggregation switches, and, for an effect with a length, its keyframes on a timeline
''' (KeyframeTimelineControl) with buttons that add a keyframe at the timeline's time or store the
''' current values in the selected keyframe. ShowAllEffects shows every effect of the container;
''' otherwise only the effects on the selected groups are shown.
''' </summary>
Public Class EffectSettingsPanel
    Inherits Container

    Public ShowAllEffects As Boolean = False

    Private model As ShowData
    Private effects As effectContainer
    Private sections As New List(Of EffectSection)
    Private bindingPath As New BindingPath("Effect Settings Panel")
    Private sectionMargin As Integer = 6, spacing As Integer = 4, rowHeight As Integer = 20, timelineHeight As Integer = 24
    Private layoutPending As Boolean

    Public Sub New(ByVal sm As ShowData, ByVal ec As effectContainer)
        InitializeComponent()
        ContainerType = PanelTypes.EffectSettings
        model = sm
        effects = ec

        ignoreAutoRedraw = True
        SetStyle(ControlStyles.ResizeRedraw, True) : SetStyle(ControlStyles.DoubleBuffer, True) : SetStyle(ControlStyles.AllPaintingInWmPaint, True)
    End Sub

    ''' <summary>
    ''' Called about every 33 ms. Values changed in the panel since the last call go into their
    ''' effect; the switches and keyframes show the effect's own state. The sections are rebuilt
    ''' when the shown effects change.
    ''' </summary>
    Public Sub UpdateEffects()
        Dim shown As List(Of EffectData) = shownEffects()
        Dim same As Boolean = sections.Count = shown.Count
        For i = 0 To shown.Count - 1
            If same AndAlso sections(i).id <> shown(i).id Then same = False
        Next
        If Not same Then buildSections(shown)

        For i = 0 To shown.Count - 1
            sections(i).update(shown(i))
        Next
        If layoutPending Then layoutSections()
    End Sub

    ''' <summary>
    ''' Takes the effect's interface into its section now, rebuilding the controls when their names
    ''' or types changed; values changed in the panel and not yet passed on are dropped.
    ''' </summary>
    Public Sub forceLoadInterface(ByVal effectId As Guid)
        For Each s In sections
            If s.id = effectId Then
                s.controlsChanged = False
                Dim values As List(Of EffectUI.uiElement) = effects.getEffectControls(effectId)
                If Not IsNothing(values) Then s.controls.setList(values)
            End If
        Next
        layoutSections()
    End Sub

    ''' <summary>
    ''' Invalidate from any thread.
    ''' </summary>
    Public Sub invokeInvalidate()
        If InvokeRequired Then
            If IsHandleCreated Then BeginInvoke(New MethodInvoker(AddressOf Invalidate))
        Else
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' The container's effects in their order; without ShowAllEffects only those that run on a
    ''' selected group or on fixtures in one.
    ''' </summary>
    Private Function shownEffects() As List(Of EffectData)
        Dim all As List(Of EffectData) = effects.getAllEffectData()
        If ShowAllEffects Then Return all

        Dim onSelection As New List(Of Guid)
        For Each g As Group In model.selectedGroups.ToArray
            For Each ef As EffectData In effects.getEffectsForGroup(g)
                onSelection.Add(ef.id)
            Next
        Next
        Return all.FindAll(Function(ef) onSelection.Contains(ef.id))
    End Function

    Private Sub buildSections(ByVal shown As List(Of EffectData))
        For Each s In sections
            s.remove()
        Next
        sections.Clear()
        For i = 0 To shown.Count - 1
            sections.Add(New EffectSection(Me, shown(i), bindingPath.Append("Effect " & (i + 1))))
        Next
        layoutSections()
    End Sub

    ''' <summary>
    ''' Stacks the sections from the top, less the scroll position; the scroll bar is enabled when
    ''' they run past the bottom.
    ''' </summary>
    Private Sub layoutSections()
        layoutPending = False
        Dim w As Integer = Width - sectionMargin * 2
        If vScrollBar.enabled Then w -= PanelScrollBar.thickness + PanelScrollBar.margin
        Dim y As Integer = sectionMargin - vScrollBar.scrollPos
        For Each s In sections
            y = s.layout(New Rectangle(sectionMargin, y, Math.Max(w, 1), 0)) + sectionMargin
        Next
        Dim contentHeight As Integer = y + vScrollBar.scrollPos
        If contentHeight > Height Then
            vScrollBar.enabled = True
            vScrollBar.Max = contentHeight
        Else
            vScrollBar.enabled = False
            vScrollBar.scrollPos = 0
        End If
        Invalidate()
    End Sub

    Private Sub effectSettings_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Try
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            e.Graphics.Clear(uiElements.PanelDim.Color)
            For Each s In sections
                uiElements.addRoundedRectangle(s.area, e.Graphics, uiElements.PanelLight, uiElements.Shadow)
            Next
            MyBase.container_Paint(sender, e)
        Catch ex As Exception
            Log.logError(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub effectSettings_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        layoutSections()
    End Sub

    Private Sub effectSettings_ScrollChanged(ByVal dir As Orientation, ByVal scrollPos As Integer) Handles MyBase.ScrollChanged
        If dir = Orientation.Vertical Then layoutSections()
    End Sub

    ''' <summary>
    ''' One effect's elements. Changes made here go to the effect through the container and, for an
    ''' effect that a cue started, into the cues as well, saved as one undo step.
    ''' </summary>
    Private Class EffectSection
        Public id As Guid
        Public area As Rectangle
        ''' <summary>
        ''' Set when a control's value changed; the next update passes the values on.
        ''' </summary>
        Public controlsChanged As Boolean
        ''' <summary>
        ''' Set while values changed here override the keyframes of the effect, until they are stored
        ''' in a keyframe.
        ''' </summary>
        Private overriding As Boolean
        Private panel As EffectSettingsPanel
        Private hasLength As Boolean
        Private controlsHeight As Integer

        Public WithEvents header As ToggleControl
        Public WithEvents controls As EffectsControl
        Private WithEvents fadeIn As ToggleControl
        Private WithEvents fadeOut As ToggleControl
        Private WithEvents useKeyframes As ToggleControl
        Private WithEvents bounce As ToggleControl
        Private WithEvents byGroup As ToggleControl
        Private WithEvents aggregation As NumericUpDownControl
        Private WithEvents addKey As ButtonControl
        Private WithEvents updateKey As ButtonControl
        Private WithEvents timeline As KeyframeTimelineControl
        Private elements As New List(Of BaseControl)

        Public Sub New(ByVal owner As EffectSettingsPanel, ByVal data As EffectData, ByVal path As BindingPath)
            panel = owner
            id = data.id
            header = New ToggleControl(panel, path.Append("Enabled"))
            header.tooltip = "Runs or stops the effect."
            controls = New EffectsControl(panel, path.Append("Controls"))
            fadeIn = New ToggleControl(panel, path.Append("Fade In"))
            fadeIn.Name = "Fade In" : fadeIn.tooltip = "Fades the effect in over the cue's fade in time."
            fadeOut = New ToggleControl(panel, path.Append("Fade Out"))
            fadeOut.Name = "Fade Out" : fadeOut.tooltip = "Fades the effect out over the cue's fade out time."
            useKeyframes = New ToggleControl(panel, path.Append("Keyframes"))
            useKeyframes.Name = "Keyframes" : useKeyframes.tooltip = "Moves the values between the keyframes; off, the first keyframe holds."
            bounce = New ToggleControl(panel, path.Append("Bounce"))
            bounce.Name = "Bounce" : bounce.tooltip = "Plays forward and back; off, the effect loops."
            byGroup = New ToggleControl(panel, path.Append("By Group"))
            byGroup.Name = "By Group" : byGroup.tooltip = "Splits the fixtures into this many groups; off, steps take this many fixtures each."
            aggregation = New NumericUpDownControl(panel, path.Append("Aggregation"))
            aggregation.ButtonLayout = Orientation.Horizontal
            aggregation.Minimum = 1
            aggregation.tooltip = "Fixtures in each step, or number of groups."
            addKey = New ButtonControl(panel, path.Append("Add Keyframe"))
            addKey.Name = "Add Key" : addKey.tooltip = "Adds a keyframe with the current values at the timeline's time."
            updateKey = New ButtonControl(panel, path.Append("Update Keyframe"))
            updateKey.Name = "Update Key" : updateKey.tooltip = "Stores the current values in the selected keyframe."
            timeline = New KeyframeTimelineControl(panel, path.Append("Keyframes Timeline"))

            elements.AddRange(New BaseControl() {header, controls, fadeIn, fadeOut, useKeyframes, bounce, byGroup, aggregation, addKey, updateKey, timeline})
            panel.uiControls.AddRange(elements)
            controls.setList(data.controls)
            update(data)
        End Sub

        ''' <summary>
        ''' Passes changed values to the effect, or, while its keyframes move them, shows them; then
        ''' shows the effect's state.
        ''' </summary>
        Public Sub update(ByVal data As EffectData)
            Dim keyed As Boolean = Not IsNothing(data.keyframes) AndAlso data.keyframes.Count > 0
            If controlsChanged Then
                controlsChanged = False
                Dim values As New List(Of EffectUI.uiElement)(controls.objectList)
                panel.effects.setEffectControls(id, values)
                ' With keyframes the effect would take their values back at its next time.
                If keyed Then
                    panel.effects.setEffectOverride(id, values)
                    overriding = True
                End If
            ElseIf keyed And Not overriding Then
                controls.setList(data.controls)
            End If

            Dim failed As String = If(panel.effects.getEffectFailed(id), " (failed)", "")
            header.Name = panel.effects.getEffectName(id) & failed
            show(header, panel.effects.getEffectEnabled(id))
            show(fadeIn, data.fadeIn)
            show(fadeOut, data.fadeOut)
            show(useKeyframes, data.useKeyframes)
            show(bounce, data.playbackMode = Effect.PlaybackModes.BouncePlayback)
            show(byGroup, data.aggregationType = Effect.AggregationTypes.Group)
            If aggregation.Value <> data.aggregationValue Then aggregation.SetValueSilently(data.aggregationValue)

            ' The timeline needs a length to place keyframes on; an effect outside a cue has none.
            If hasLength <> (data.length > 0) Then
                hasLength = data.length > 0
                panel.layoutPending = True
            End If
            timeline.Duration = data.length
            timeline.FadeIn = If(data.fadeIn, data.fadeInTime, 0)
            timeline.FadeOut = If(data.fadeOut, data.fadeOutTime, 0)
            If hasLength Then timeline.SetKeyframes(data.keyframes)
        End Sub

        Private Sub show(ByVal t As ToggleControl, ByVal value As Boolean)
            If t.Value <> value Then t.setValueSilently(value)
        End Sub

        ''' <summary>
        ''' Places the elements from the top of bounds and returns the bottom of the section.
        ''' </summary>
        Public Function layout(ByVal bounds As Rectangle) As Integer
            Dim pad As Integer = panel.spacing, row As Integer = panel.rowHeight
            Dim third As Integer = (bounds.Width - pad * 4) \ 3
            Dim y As Integer = bounds.Y + pad
            header.Bounds = New Rectangle(bounds.X + pad, y, bounds.Width - pad * 2, row)
            y += row + pad

            ' The controls set their own height from their rows; none leave no gap.
            controls.Bounds = New Rectangle(bounds.X + pad, y, bounds.Width - pad * 2, 0)
            If controls.controls.Count > 0 Then y = controls.Bounds.Bottom + pad

            fadeIn.Bounds = New Rectangle(bounds.X + pad, y, third, row)
            fadeOut.Bounds = New Rectangle(fadeIn.Bounds.Right + pad, y, third, row)
            useKeyframes.Bounds = New Rectangle(fadeOut.Bounds.Right + pad, y, third, row)
            y += row + pad
            bounce.Bounds = New Rectangle(bounds.X + pad, y, third, row)
            byGroup.Bounds = New Rectangle(bounce.Bounds.Right + pad, y, third, row)
            aggregation.Bounds = New Rectangle(byGroup.Bounds.Right + pad, y, third, row)
            y += row + pad

            addKey.Visible = hasLength : updateKey.Visible = hasLength : timeline.Visible = hasLength
            If hasLength Then
                addKey.Bounds = New Rectangle(bounds.X + pad, y, third, row)
                updateKey.Bounds = New Rectangle(addKey.Bounds.Right + pad, y, third, row)
                y += row + pad
                timeline.Bounds = New Rectangle(bounds.X + pad, y, bounds.Width - pad * 2, panel.timelineHeight)
                y += panel.timelineHeight + pad
            End If

            area = New Rectangle(bounds.X, bounds.Y, bounds.Width, y - bounds.Y)
            Return y
        End Function

        Public Sub remove()
            For Each c In elements
                panel.uiControls.Remove(c)
                unregister(c)
            Next
        End Sub

        Private Sub unregister(ByVal c As BaseControl)
            c.Unregister()
            For Each child In c.uiControls
                unregister(child)
            Next
        End Sub

        ''' <summary>
        ''' Settings changed here go into the cues that hold the effect.
        ''' </summary>
        Private Sub saveSettings()
            If panel.effects.isEffectFromCue(id) Then
                Dim aggregationType As Effect.AggregationTypes = If(byGroup.Value, Effect.AggregationTypes.Group, Effect.AggregationTypes.Cluster)
                Dim playbackMode As Effect.PlaybackModes = If(bounce.Value, Effect.PlaybackModes.BouncePlayback, Effect.PlaybackModes.LoopPlayback)
                panel.model.cues.updateEffectSettings(id, fadeIn.Value, fadeOut.Value, useKeyframes.Value, aggregationType, CInt(aggregation.Value), playbackMode)
                panel.saveData("Effect Settings Changed", FileIO.saveType.cue)
            End If
        End Sub

        Private Sub saveKeyframes()
            If panel.effects.isEffectFromCue(id) Then
                panel.model.cueManager.updateKeyframes(id, panel.effects.getEffectKeyframes(id))
                panel.saveData("Effect Keyframes Changed", FileIO.saveType.cue)
            End If
        End Sub

#Region "Handlers"
        Private Sub header_toggled(ByVal sender As Object, ByVal e As EventArgs) Handles header.toggled
            panel.effects.setEffectEnabled(id, header.Value)
        End Sub

        Private Sub controls_ValueChanged(ByVal sender As Object, ByVal value As Double) Handles controls.ValueChanged
            controlsChanged = True
        End Sub

        ''' <summary>
        ''' Raised on every update of the list; only a change of the height it takes moves the rest.
        ''' </summary>
        Private Sub controls_ListChanged() Handles controls.ListChanged
            Dim height As Integer = If(controls.controls.Count > 0, controls.Height, 0)
            If height <> controlsHeight Then
                controlsHeight = height
                panel.layoutPending = True
            End If
        End Sub

        Private Sub fadeIn_toggled(ByVal sender As Object, ByVal e As EventArgs) Handles fadeIn.toggled
            panel.effects.setEffectFadeIn(id, fadeIn.Value)
            saveSettings()
        End Sub

        Private Sub fadeOut_toggled(ByVal sender As Object, ByVal e As EventArgs) Handles fadeOut.toggled
            panel.effects.setEffectFadeOut(id, fadeOut.Value)
            saveSettings()
        End Sub

        Private Sub useKeyframes_toggled(ByVal sender As Object, ByVal e As EventArgs) Handles useKeyframes.toggled
            panel.effects.setEffectUseKeyframes(id, useKeyframes.Value)
            saveSettings()
        End Sub

        Private Sub bounce_toggled(ByVal sender As Object, ByVal e As EventArgs) Handles bounce.toggled
            panel.effects.setEffectPlaybackMode(id, If(bounce.Value, Effect.PlaybackModes.BouncePlayback, Effect.PlaybackModes.LoopPlayback))
            saveSettings()
        End Sub

        Private Sub byGroup_toggled(ByVal sender As Object, ByVal e As EventArgs) Handles byGroup.toggled
            panel.effects.setEffectAggregationType(id, If(byGroup.Value, Effect.AggregationTypes.Group, Effect.AggregationTypes.Cluster))
            saveSettings()
        End Sub

        ''' <summary>
        ''' Typed text is not held to the minimum, so values under 1 are not passed on: the effect
        ''' divides by this.
        ''' </summary>
        Private Sub aggregation_ValueChanged(ByVal sender As Object, ByVal value As Double) Handles aggregation.ValueChanged
            If value >= 1 Then
                panel.effects.setEffectAggregationValue(id, CInt(value))
                saveSettings()
            End If
        End Sub

        Private Sub addKey_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles addKey.MouseClick
            Dim keyTime As Double = Math.Min(Math.Max(timeline.Time, 0), timeline.Duration)
            panel.effects.addEffectKeyframe(id, keyTime, New List(Of EffectUI.uiElement)(controls.objectList))
            storedInKeyframe()
        End Sub

        ''' <summary>
        ''' The effect stores its interface's values in the keyframe, so the panel's values go there
        ''' first.
        ''' </summary>
        Private Sub updateKey_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles updateKey.MouseClick
            If Not IsNothing(timeline.SelectedKeyframe) Then
                panel.effects.setEffectControls(id, New List(Of EffectUI.uiElement)(controls.objectList))
                panel.effects.updateEffectKeyframe(id, timeline.SelectedKeyframe.id, timeline.SelectedKeyframe.keyTime)
                storedInKeyframe()
            End If
        End Sub

        ''' <summary>
        ''' Once stored, the values no longer override the keyframes.
        ''' </summary>
        Private Sub storedInKeyframe()
            panel.effects.clearEffectOverride(id)
            overriding = False
            saveKeyframes()
        End Sub

        Private Sub timeline_KeyframeMoved(ByVal sender As Object, ByVal e As EventArgs) Handles timeline.KeyframeMoved
            Dim key As effectKeyframe = CType(sender, effectKeyframe)
            panel.effects.updateEffectKeyframeTime(id, key.id, key.keyTime)
            saveKeyframes()
        End Sub

        Private Sub timeline_KeyframeDeleted(ByVal sender As Object, ByVal e As EventArgs) Handles timeline.KeyframeDeleted
            Dim key As effectKeyframe = CType(sender, effectKeyframe)
            panel.effects.removeEffectKeyframe(id, key.id)
            saveKeyframes()
        End Sub

        Private Sub timeline_TimeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles timeline.TimeChanged
            panel.Invalidate()
        End Sub
#End Region
    End Class
End Class
