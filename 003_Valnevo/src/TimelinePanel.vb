' Draws a show's timeline and turns mouse and keyboard input into edits on the ShowData it is
' given. The panel is a time ruler with command markers, rows of nested cues with effect lanes, an
' audio strip and a playback cursor. Two shared values drive every time-to-pixel conversion and
' must be updated together: timeSpacing (pixels per time unit) and timeOffset (the time at the
' left edge of the cue area). Mouse down records what was hit in dragMode, dragType and the
' selection lists. Mouse move applies incremental deltas to those objects, and mouse up reports
' the result through cueMoved or saveData. Painting runs Paint, then BuildFrames, which calls
' drawAudio, the recursive DrawCues and drawMarkers, and also refreshes layout fields such as
' AudioTrackY and scrollBarMargin that the mouse handlers read.
Imports System.Math
Imports System.Windows.Forms.Control

Partial Public Class TimelinePanel
    Inherits Container
    'draw options
    Dim EffectTracks As Integer = 2
    ''' <summary>
    ''' Width in pixels of the left label column. timeToPixel and pixelToTime add or subtract it, so
    ''' at timeOffset 0 time zero sits at x = 170, and the beats buttons are placed just inside its
    ''' right edge.
    ''' </summary>
    Dim TrackLabelWidth As Integer = 170
    Dim AudioTrackHeight As Integer = 30
    ''' <summary>
    ''' Top y of the audio strip. BuildFrames sets it on every paint, and mouse down uses it to
    ''' split the cue rows from the audio strip, so before the first paint it is still 0.
    ''' </summary>
    Dim AudioTrackY As Integer
    Dim MainTrackHeight As Integer = 100
    Dim EffectTrackHeight As Integer = 50
    ''' <summary>
    ''' Height of the ruler band. Clicks at or above it go to markers and the cursor, and cue rows
    ''' are counted downward from it.
    ''' </summary>
    Dim TimeHeight As Integer = 30
    Dim drawMargin As Integer = 5
    ''' <summary>
    ''' Each cue row is cueHeight + cueMargin = 32 pixels tall, so the 1-based row under a point is
    ''' floor((y - TimeHeight) / 32) + 1.
    ''' </summary>
    Dim cueHeight As Integer = 30
    Dim cueMargin As Integer = 2
    ''' <summary>
    ''' Size of the square fade handles and width of the in and out edge strips, used both for
    ''' drawing and for hit testing, so the two always agree.
    ''' </summary>
    Dim cueFadeHandle As Integer = 8
    ''' <summary>
    ''' Height of the bottom strip that holds the scroll bar and zoom buttons. BuildFrames
    ''' recomputes it from the scroll bar's bounds, and mouse down uses it to find the lower limit
    ''' of the audio area.
    ''' </summary>
    Dim scrollBarMargin As Integer

    ''' <summary>
    ''' Colours are read from the shared uiElements palette once, when the panel is constructed.
    ''' </summary>
    Dim bgColor As Color = uiElements.PanelDim.Color
    Dim timeColor As Color = uiElements.PanelLight.Color
    Dim trackColor As Color = uiElements.PanelDim.Color
    Dim trackLabelColor As Color = uiElements.PanelLight.Color
    Dim audioTrackColor As Color = uiElements.PanelDim.Color
    Dim audioTrackLabelColor As Color = uiElements.PanelLight.Color
    Dim highlightPen As Pen = uiElements.Highlight
    Dim shadowPen As Pen = uiElements.Shadow


    ''' <summary>
    ''' Recomputed on every paint as 1.3 times the latest end of any cue or audio track, rounded.
    ''' Only its start value of 100 is used for the first scroll range.
    ''' </summary>
    Dim MaxTime As Integer = 100 'in seconds (times timescale)
    ''' <summary>
    ''' Zoom factor. timeSpacing is always recalculated as 30 × drawScale, so at 2.0 one time unit
    ''' spans 60 pixels.
    ''' </summary>
    Dim drawScale As Double = 1
    Const baseTimeSpacing As Integer = 30 'in pixels
    ''' <summary>
    ''' Every conversion reads this rather than drawScale, so each zoom path has to refresh it after
    ''' changing drawScale.
    ''' </summary>
    Dim timeSpacing As Double = baseTimeSpacing 'in pixels * drawScale
    Dim timeDisplayOffset As Double = 0 'in timeunits (sets offset of time display)
    ''' <summary>
    ''' Setting the offset also moves the scroll bar. ScrollChange does the reverse by writing
    ''' timeDisplayOffset directly, which keeps the two from calling each other in a loop.
    ''' </summary>
    Private Property timeOffset As Double
        Get
            Return timeDisplayOffset
        End Get
        Set(ByVal value As Double)
            timeDisplayOffset = value

            ' timeToPixel already sees the new offset, so timeToPixel(value) is 170 and
            ' timeToPixel(0) is 170 − value × timeSpacing. scrollPos therefore becomes value ×
            ' timeSpacing, for example offset 4 at 30 px gives 120.
            hScrollBar.scrollPos = timeToPixel(value) - timeToPixel(0)
        End Set
    End Property
    ''' <summary>
    ''' The panel's selected time: set by ruler clicks, scrubbing, Home/End and setTime, shown in
    ''' the time readout and used as the paste position. The cursor line itself is drawn at
    ''' TimeHandler.time.
    ''' </summary>
    Dim cursorTime As Double = 0
    ''' <summary>
    ''' X of the last mouse position already applied. Each drag step uses (offsetStart − e.X) /
    ''' timeSpacing as a time delta and then moves offsetStart to e.X, so changes build up step by
    ''' step instead of being measured from the press point.
    ''' </summary>
    Dim offsetStart As Integer = 0

    Public Event buttonPress(b As CueControlsPanel.buttonType)
    Public Event changeCueList(cuelist As String)
    ''' <summary>
    ''' Point of the last mouse down. Mouse up compares against it to decide whether a cue was
    ''' really moved, and mouse move checks its Y to tell a ruler scrub from other drags.
    ''' </summary>
    Dim clickPoint As Point

    'data mode variables
    Dim showManager As ShowData
    ''' <summary>
    ''' Selection order matters: the last cue is the target for tracking loads and the paste parent,
    ''' while mouse up reports the first one in cueMoved.
    ''' </summary>
    Dim selectedCues As New List(Of Cue)
    Dim selectedAudio As New List(Of AudioProvider)
    Dim selectedMarkers As New List(Of markerContainer)

    'interactive mode variables
    Dim bMultiSelect As Boolean
    Dim bSkipSnap As Boolean
    ''' <summary>
    ''' Which part of a cue or audio block the mouse went down on. Mouse move reads it to choose
    ''' between a fade, an edge or a whole-block drag.
    ''' </summary>
    Dim dragMode As hitResult

    Private Enum hitResult
        noHit
        mainArea
        fadeIn
        fadeOut
        inPoint
        outPoint
        effects
        marker
    End Enum
    ''' <summary>
    ''' What kind of object the current drag acts on. Mouse move only edits cues, audio or markers
    ''' when the matching value was set on mouse down.
    ''' </summary>
    Dim dragType As hitType

    Private Enum hitType
        noHit
        cue
        audio
        marker
    End Enum

    Dim bScrolling As Boolean = False
    Dim endTime As Integer
    ''' <summary>
    ''' Throttles TimeChanged while scrubbing. Mouse up stops and resets it so that the first event
    ''' of the next scrub fires at once.
    ''' </summary>
    Dim scrubGate As New Stopwatch
    ''' <summary>
    ''' Keyboard zoom adds or subtracts this fixed step. The wheel and the zoom buttons instead
    ''' change drawScale by 10 percent of its current value.
    ''' </summary>
    Dim scaleChangeAmount As Double = 0.15

#Region "Track Positioning"
    Public Enum snapPoint
        snapStart
        snapEnd
    End Enum

    ''' <summary>
    ''' Identifies one cue edge that is highlighted as a snap target. DrawCues draws an orange and
    ''' yellow line at the start or end of the cue whose ID matches snapID.
    ''' </summary>
    Public Structure snapData
        Dim snapTime As Double
        Dim snapPos As snapPoint
        Dim snapID As Guid
    End Structure

    Dim SnapCurrent As Integer = -1
    Dim Snap As snapData
#End Region

    ''' <summary>
    ''' Nesting level of the clicked cue at mouse down. Mouse up compares the last selected cue
    ''' against it to detect a level change made during the drag.
    ''' </summary>
    Dim startDragLevel As Integer
    ''' <summary>
    ''' While set, a left drag behaves like a middle drag: it shows the hand cursor and edits
    ''' nothing.
    ''' </summary>
    Dim bMove As Boolean 'set when m is pressed for move mode

    ''' <summary>
    ''' Fixed lanes under a cue, one per effect. Each slot holds the ID of the effect drawn in that
    ''' lane, or Guid.Empty when the lane is free. Paint rebuilds it with cueHeight / (effectHeight
    ''' + 1) + 1 = 7 slots.
    ''' </summary>
    Dim effectTracking As New List(Of Guid)
    Dim effectHeight As Integer = 4

    ''' <summary>
    ''' Mouse down swaps these menus into ContextMenuStrip when a marker or an audio block is hit,
    ''' and otherwise puts TimelineContextMenu back.
    ''' </summary>
    Dim markerMenu As New ContextMenuStrip
    Dim audioMenu As New ContextMenuStrip

    ''' <summary>
    ''' Beats toggle at the right of the time readout: x 112, y 1, 56 × 13 pixels. The settings
    ''' button sits directly below it at y 15. Both lie left of TrackLabelWidth, so clicks on them
    ''' never reach the timeline logic.
    ''' </summary>
    Dim beatsBounds As New Rectangle(TrackLabelWidth - 58, 1, 56, (TimeHeight - 4) / 2)
    Dim beatsSettings As New Rectangle(TrackLabelWidth - 58, beatsBounds.Height + 2, 56, beatsBounds.Height)

    ''' <summary>
    ''' Both zoom buttons derive their binding paths from this base by appending their own name.
    ''' </summary>
    Dim bindingPath As New BindingPath("Timeline Panel")
    Private WithEvents ZoomPlusButton As New ButtonControl(Me, bindingPath.Append("Zoom In"))
    Private WithEvents ZoomMinusButton As New ButtonControl(Me, bindingPath.Append("Zoom Out"))

    ''' <summary>
    ''' Keeps the show data that every handler edits, builds the three context menus and sets the
    ''' first scroll range. InitializeComponent has to run before TimelineContextMenu is touched.
    ''' </summary>
    Public Sub New(ByVal sm As ShowData)

        showManager = sm
        ContainerType = PanelTypes.Timeline

        ' This call is required by the designer.
        InitializeComponent()

        TimelineContextMenu.Items(0).Text = "Rename"

        ' Each submenu entry creates a different CommandMarker subclass at the current playback
        ' time through addMarker.
        Dim markerMenuItem As New ToolStripMenuItem("Add Command Marker")
        markerMenuItem.DropDownItems.Add("Label")
        AddHandler markerMenuItem.DropDownItems(0).Click, AddressOf labelMarker
        markerMenuItem.DropDownItems.Add("Goto Time")
        AddHandler markerMenuItem.DropDownItems(1).Click, AddressOf gotoTimeMarker
        markerMenuItem.DropDownItems.Add("Pause")
        AddHandler markerMenuItem.DropDownItems(2).Click, AddressOf pauseMarker
        markerMenuItem.DropDownItems.Add("Midi Show Control")
        AddHandler markerMenuItem.DropDownItems(3).Click, AddressOf midiShowControlMarker
        TimelineContextMenu.Items.Add(markerMenuItem)

        markerMenuItem.DropDownItems.Add("Load Cuelist")
        AddHandler markerMenuItem.DropDownItems(4).Click, AddressOf loadCuelistMarker
        TimelineContextMenu.Items.Add(markerMenuItem)

        TimelineContextMenu.Items.Add("Copy")
        TimelineContextMenu.Items.Add("Paste")
        TimelineContextMenu.Items.Add("Load Tracking")
        TimelineContextMenu.Items.Add("Load Cumulative Tracking")
        TimelineContextMenu.Items.Add("Split")
        TimelineContextMenu.Items.Add("Subdivide")
        TimelineContextMenu.Items.Add("Collapse")
        TimelineContextMenu.Items.Add("Follow/Hold")
        TimelineContextMenu.Items.Add("Delete")
        ' Handlers are attached by position, so these indices depend on how many items were added
        ' above and in what order; inserting a menu item shifts every one of them.
        AddHandler TimelineContextMenu.Items(2).Click, AddressOf Copy
        AddHandler TimelineContextMenu.Items(3).Click, AddressOf Paste
        AddHandler TimelineContextMenu.Items(4).Click, AddressOf loadCueTracking
        AddHandler TimelineContextMenu.Items(5).Click, AddressOf loadCumulativeTracking
        AddHandler TimelineContextMenu.Items(6).Click, AddressOf split
        AddHandler TimelineContextMenu.Items(7).Click, AddressOf subdivide
        AddHandler TimelineContextMenu.Items(8).Click, AddressOf collapse
        AddHandler TimelineContextMenu.Items(9).Click, AddressOf toggleHoldFollow
        AddHandler TimelineContextMenu.Items(10).Click, AddressOf delete

        markerMenu.Items.Add("Edit")
        markerMenu.Items.Add("Delete")
        markerMenu.Items.Add("Relative")
        ' Checked by default. Mouse down resets the check mark to the relative flag of each marker
        ' it selects.
        DirectCast(markerMenu.Items(2), ToolStripMenuItem).Checked = True
        AddHandler markerMenu.Items(0).Click, AddressOf editMarker
        AddHandler markerMenu.Items(1).Click, AddressOf deleteMarker
        AddHandler markerMenu.Items(2).Click, AddressOf relativeMarker

        audioMenu.Items.Add("Delete")
        AddHandler audioMenu.Items(0).Click, AddressOf delete

        ' Enables dropping audio files, which Timeline_DragEnter filters and Timeline_DragDrop
        ' turns into audio tracks.
        AllowDrop = True

        hScrollBar.enabled = True
        ' Scroll range in pixels for the default 100 time units. BuildFrames updates it on each
        ' paint.
        hScrollBar.Max = timeToPixel(MaxTime)

        ZoomPlusButton.Name = "+"
        ZoomMinusButton.Name = "-"

        ZoomPlusButton.tooltip = "Zoom in."
        ZoomMinusButton.tooltip = "Zoom out."

        uiControls.Add(ZoomPlusButton)
        uiControls.Add(ZoomMinusButton)
    End Sub

    ''' <summary>
    ''' Acts on the most recently selected marker only. Initialize is the same call a double click
    ''' on a marker makes.
    ''' </summary>
    Private Sub editMarker(sender As Object, e As System.EventArgs)
        selectedMarkers(selectedMarkers.Count - 1).marker.Initialize()
        saveData("Marker Edited", FileIO.saveType.cue)
    End Sub

    ''' <summary>
    ''' Removes each selected marker from both the show data and the drawn container list, so the
    ''' count check in drawMarkers still matches.
    ''' </summary>
    Private Sub deleteMarker(sender As Object, e As System.EventArgs)
        For i As Integer = 0 To selectedMarkers.Count - 1
            showManager.markers.Remove(selectedMarkers(i).marker)
            markerContainers.Remove(selectedMarkers(i))
        Next
        saveData("Marker Removed", FileIO.saveType.cue)
    End Sub

    ''' <summary>
    ''' Toggles the relative flag of the last selected marker and mirrors the new value on the menu
    ''' check mark.
    ''' </summary>
    Private Sub relativeMarker(sender As Object, e As System.EventArgs)
        selectedMarkers(selectedMarkers.Count - 1).marker.relativePositioning = Not selectedMarkers(selectedMarkers.Count - 1).marker.relativePositioning
        DirectCast(sender, ToolStripMenuItem).Checked = selectedMarkers(selectedMarkers.Count - 1).marker.relativePositioning
        saveData("Marker Relative Changed", FileIO.saveType.cue)
    End Sub

    ''' <summary>
    ''' Relays a marker's TimeChanged as this panel's TimeChanged. buildMarkers wires it to every
    ''' marker.
    ''' </summary>
    Public Sub markerTimeChange(t As Double, scrubbing As Boolean)
        RaiseEvent TimeChanged(t, scrubbing)
    End Sub

    ''' <summary>
    ''' Relays a marker's pause request as if the Pause button had been pressed.
    ''' </summary>
    Public Sub markerPause()
        RaiseEvent buttonPress(CueControlsPanel.buttonType.PauseButton)
    End Sub

    Public Sub markerCuelist(name As String)
        showManager.selectCuelist(name)
    End Sub

    ''' <summary>
    ''' The marker is added to the show first, then initialised, then buildMarkers gives it a
    ''' container and event handlers, and only then is the change saved.
    ''' </summary>
    Public Sub addMarker(m As CommandMarker)
        showManager.markers.Add(m)
        m.Initialize()
        buildMarkers()
        saveData("Marker Added", FileIO.saveType.cue)
    End Sub

    Private Sub labelMarker(sender As Object, e As System.EventArgs)
        Dim m As New LabelMarker(TimeHandler.time, showManager)
        addMarker(m)
    End Sub

    Private Sub gotoTimeMarker(sender As Object, e As System.EventArgs)
        Dim m As New GotoTimeMarker(TimeHandler.time, showManager)
        addMarker(m)
    End Sub

    Private Sub pauseMarker(sender As Object, e As System.EventArgs)
        Dim m As New PauseMarker(TimeHandler.time, showManager)
        addMarker(m)
    End Sub

    Private Sub midiShowControlMarker(sender As Object, e As System.EventArgs)
        Dim m As New MidiShowControlMarker(TimeHandler.time, showManager)
        addMarker(m)
    End Sub

    Private Sub loadCuelistMarker(sender As Object, e As System.EventArgs)
        Dim m As New LoadCuelistMarker(TimeHandler.time, showManager)
        addMarker(m)
    End Sub

    ''' <summary>
    ''' Rebuilds all containers from showManager.markers, so container i always belongs to marker i
    ''' and shows the number i + 1.
    ''' </summary>
    Public Sub buildMarkers()
        markerContainers.Clear()

        For i As Integer = 0 To showManager.markers.Count - 1
            ' Each handler is removed before it is added, so repeated rebuilds leave exactly one
            ' subscription per marker instead of stacking duplicates.
            RemoveHandler showManager.markers(i).TimeChanged, AddressOf markerTimeChange
            AddHandler showManager.markers(i).TimeChanged, AddressOf markerTimeChange
            RemoveHandler showManager.markers(i).pausePlayback, AddressOf markerPause
            AddHandler showManager.markers(i).pausePlayback, AddressOf markerPause
            RemoveHandler showManager.markers(i).loadCuelist, AddressOf markerCuelist
            AddHandler showManager.markers(i).loadCuelist, AddressOf markerCuelist

            Dim container As New markerContainer(showManager.markers(i))
            ' Width grows by 5 pixels per extra digit of the displayed number: markers 1 to 9 are
            ' 15 px wide, 10 to 99 are 20 px. drawMarkers sets X on each paint.
            container.bounds = New Rectangle(0, 0, 15 + ((i + 1).ToString.Length - 1) * 5, 15)
            container.index = i
            markerContainers.Add(container)
        Next
    End Sub

    ''' <summary>
    ''' Only runs with cue nesting enabled. cueMoved is raised on the root with its rebuild flag
    ''' set.
    ''' </summary>
    Private Sub subdivide(sender As Object, e As System.EventArgs)
        If showManager.settings.allowCueNesting Then
            For Each c As Cue In selectedCues
                c.subdivide()
            Next
            RaiseEvent cueMoved(showManager.cues, True, True, True, False)
        Else
            MsgBox("Subdivide is only available with Cue Nesting enabled.")
        End If
    End Sub

    ''' <summary>
    ''' Collapses each selected cue and then empties the selection before reporting the change
    ''' through cueMoved.
    ''' </summary>
    Private Sub collapse(sender As Object, e As System.EventArgs)
        If showManager.settings.allowCueNesting Then
            For Each c As Cue In selectedCues
                c.collapse()
            Next
            selectedCues.Clear()
            RaiseEvent cueMoved(showManager.cues, True, True, False, False)
        Else
            MsgBox("Collapse is only available with Cue Nesting enabled.")
        End If
    End Sub

#Region "Copy Pasting"
    Private Sub Copy(sender As Object, e As System.EventArgs)
        copySelectedCues()
    End Sub

    Dim copyCues As New List(Of Cue)

    ''' <summary>
    ''' The clipboard holds clones taken at copy time. pasteCues builds new cues from these, not
    ''' from the live selection.
    ''' </summary>
    Private Sub copySelectedCues()
        copyCues.Clear()
        For i As Integer = 0 To selectedCues.Count - 1
            copyCues.Add(selectedCues(i).clone)
        Next
    End Sub

    Private Sub Paste(sender As Object, e As System.EventArgs)
        pasteCues()
    End Sub

    ''' <summary>
    ''' effectIDs is cleared so the old-to-new effect ID map covers only this paste. Sorting by
    ''' start time makes index i follow time order, and i sets the small time offset of each pasted
    ''' cue.
    ''' </summary>
    Private Sub pasteCues()
        effectIDs.Clear()
        If copyCues.Count > 0 Then
            sortCuesByTime(copyCues)

            Dim fullParent As Cue = Nothing
            ' Pasted cues go under the root unless nesting is on and something is selected; in
            ' that case they become children of the last selected cue.
            If selectedCues.Count = 0 Or Not showManager.settings.allowCueNesting Then
                fullParent = showManager.cues
            Else
                fullParent = selectedCues(selectedCues.Count - 1)
            End If

            selectedCues.Clear()

            ' Each pasted cue gets its source's name and is deep-copied under the parent. The
            ' pasted cues then replace the selection.
            For i As Integer = 0 To copyCues.Count - 1
                Dim newCue As New Cue(copyCues(i).getName)
                duplicateCue(fullParent, copyCues(i), newCue, i)
                selectedCues.Add(newCue)
            Next

            RaiseEvent cueMoved(showManager.cues, True, True, True, True)
            saveData("Cues Pasted", FileIO.saveType.cue)
            RaiseEvent selectionChanged(selectedCues, selectedAudio)
        End If
    End Sub
#End Region

    Private Sub ScrollChange(dir As System.Windows.Forms.Orientation, scrollPos As Integer) Handles Me.ScrollChanged
        If dir = Windows.Forms.Orientation.Horizontal Then
            ' Inverse of the timeOffset setter. With p = scrollPos + 170 − oldOffset ×
            ' timeSpacing, pixelToTime returns scrollPos / timeSpacing, so scrollPos 120 at 30 px
            ' gives offset 4.
            timeDisplayOffset = pixelToTime(scrollPos + timeToPixel(0))
        End If
    End Sub

#Region "Tracking Loading and KeyPresses"

    ''' <summary>
    ''' Recursively copies timing, tracking, effects, kill-effect references, cue type and children
    ''' from sourceCue into destCue. It then attaches destCue to parent and moves it to the paste
    ''' cursor.
    ''' </summary>
    Private Sub duplicateCue(parent As Cue, sourceCue As Cue, destCue As Cue, index As Integer)
        destCue.setLength(sourceCue.getLength)
        destCue.setStartTime(sourceCue.getStartTime(False), False)
        destCue.setFadeIn(sourceCue.getFadeIn)
        destCue.setFadeOut(sourceCue.getFadeOut)

        ' Timing and tracking are copied first so that new effects can take their start from
        ' destCue before the final move.
        destCue.setTrackingData(sourceCue.getTrackingData)

        Dim oldEffects As List(Of EffectData) = sourceCue.getEffects
        Dim newEffects As New List(Of EffectData)

        ' New lists are built for controls, keyframes and groups, so adding or removing entries on
        ' the copy leaves the source's lists unchanged. Each effect gets a fresh ID.
        If Not IsNothing(oldEffects) Then
            For Each e As EffectData In oldEffects
                Dim d As New EffectData
                d.controls = New List(Of EffectUI.uiElement)
                For Each l As EffectUI.uiElement In e.controls
                    d.controls.Add(l)
                Next
                ' Records the old and new effect IDs so that kill-effect references, in this cue
                ' and in cues pasted later in the same operation, can be pointed at the copies.
                Dim swap As New idSwap
                swap.oldID = e.id
                d.effectColor = e.effectColor
                d.id = Guid.NewGuid
                swap.newID = d.id
                effectIDs.Add(swap)
                d.keyframes = New List(Of effectKeyframe)
                For Each key As effectKeyframe In e.keyframes
                    Dim newKey As New effectKeyframe
                    newKey.bounds = key.bounds
                    newKey.controls = New List(Of EffectUI.uiElement)
                    For Each l As EffectUI.uiElement In key.controls
                        newKey.controls.Add(l)
                    Next
                    newKey.keyTime = key.keyTime
                    d.keyframes.Add(newKey)
                Next
                d.length = e.length
                d.name = e.name
                d.parentCue = e.parentCue
                ' The start is read while destCue still has the source's start time, before the
                ' reposition at the end of this routine.
                d.start = destCue.getStartTime(False)
                d.aggregationType = e.aggregationType
                d.aggregationValue = e.aggregationValue
                d.fadeIn = e.fadeIn
                d.fadeOut = e.fadeOut
                d.playbackMode = e.playbackMode
                d.useKeyframes = e.useKeyframes
                d.originalGroups = New List(Of Guid)
                For Each a As Guid In e.originalGroups
                    d.originalGroups.Add(a)
                Next
                d.subGroups = New List(Of Guid)
                For Each g As Guid In e.subGroups
                    d.subGroups.Add(g)
                Next

                newEffects.Add(d)
            Next
        End If

        If Not IsNothing(newEffects) Then
            For i As Integer = 0 To oldEffects.Count - 1
                destCue.addEffect(newEffects(i))
            Next
        End If


        ' The kill list is copied and any ID that matches an effect duplicated earlier in this
        ' paste is swapped for its new ID. Unmatched IDs are kept, so [A, X] with A→A′ becomes
        ' [A′, X].
        Dim killEffects As List(Of Guid) = sourceCue.getKillEffects
        Dim newKillEffects As New List(Of Guid)
        For i As Integer = 0 To killEffects.Count - 1
            newKillEffects.Add(killEffects(i))
            For j As Integer = 0 To effectIDs.Count - 1
                If killEffects(i) = effectIDs(j).oldID Then
                    newKillEffects(i) = effectIDs(j).newID
                End If
            Next
        Next

        If Not IsNothing(newKillEffects) Then
            destCue.setKillEffects(newKillEffects)
        End If

        destCue.setCueType(sourceCue.getCueType)

        ' Children are duplicated with destCue as their parent and their own child index.
        Dim childCount As Integer = sourceCue.getChildCount
        If childCount > 0 Then
            For i As Integer = 0 To childCount - 1
                Dim newChild As New Cue(sourceCue.getChild(i).getName)
                duplicateCue(destCue, sourceCue.getChild(i), newChild, i)
            Next
        End If
        parent.addChild(destCue)
        ' The cue is attached before it is moved. Adding index × 0.000001 keeps copied cues in
        ' their sorted order at the cursor: three cues pasted at 10 start at 10, 10.000001 and
        ' 10.000002.
        destCue.setStartTime(cursorTime + 0.000001 * index, False)

    End Sub

    ''' <summary>
    ''' Loads tracking for the last selected cue in non-cumulative mode, with no extra group list.
    ''' </summary>
    Private Sub loadCueTracking(sender As Object, e As System.EventArgs)
        If selectedCues.Count > 0 Then
            RaiseEvent loadTracking(selectedCues(selectedCues.Count - 1), Nothing, False)
        End If
    End Sub

    ''' <summary>
    ''' Sorts in place, ascending by start time. List.Sort is not stable, so cues that share a start
    ''' time may swap places.
    ''' </summary>
    Public Sub sortCuesByTime(sortList As List(Of Cue))
        sortList.Sort(Function(ByVal elementA As Cue, ByVal elementB As Cue) elementA.getStartTime(False).CompareTo(elementB.getStartTime(False)))
    End Sub


    ''' <summary>
    ''' Held Ctrl or Shift turns on multi-select, and Alt sets the snap-skip flag; Timeline_KeyUp
    ''' clears both. Plus and minus zoom in fixed 0.15 steps, Ctrl+C copies, and M enters move mode.
    ''' </summary>
    Private Sub Timeline_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.Control Or e.Shift Then
            bMultiSelect = True
        End If
        If e.Alt Then
            bSkipSnap = True
        End If
        If e.KeyCode = Keys.Add Or e.KeyCode = Keys.Oemplus Then
            'scale up
            drawScale += scaleChangeAmount
            ' If the step would make the scale zero or negative, it is clamped to 0.1 and the rest
            ' of this zoom step is skipped.
            If drawScale <= 0 Then
                drawScale = 0.1
            Else
                timeSpacing = baseTimeSpacing * drawScale
                ' This offset would centre cursorTime in the cue area. Example: width 770 at 30 px
                ' shows 20 units, so cursor 50 wants offset 40, and from a current offset of 20
                ' the view moves halfway, to 30, then is clamped at 0.
                Dim desiredTimeOffset As Double = cursorTime - (Me.Width - TrackLabelWidth) / timeSpacing / 2
                ' The local copy shadows the property. Writing it back through Me.timeOffset also
                ' moves the scroll bar.
                Dim timeOffset As Double = Me.timeOffset
                If Not timeOffset = desiredTimeOffset Then
                    timeOffset += (desiredTimeOffset - timeOffset) * 0.5
                End If
                Me.timeOffset = timeOffset
                If Me.timeOffset < 0 Then
                    Me.timeOffset = 0
                End If
                Me.Invalidate()
            End If

        ElseIf e.KeyCode = Keys.Subtract Or e.KeyCode = Keys.OemMinus Then
            'scale down
            drawScale -= scaleChangeAmount
            If drawScale <= 0 Then
                drawScale = 0.1
            Else
                timeSpacing = baseTimeSpacing * drawScale
                Dim desiredTimeOffset As Double = cursorTime - (Me.Width - TrackLabelWidth) / timeSpacing / 2
                Dim timeOffset As Double = Me.timeOffset
                If Not timeOffset = desiredTimeOffset Then
                    timeOffset += (desiredTimeOffset - timeOffset) * 0.5
                End If
                Me.timeOffset = timeOffset
                If Me.timeOffset < 0 Then
                    Me.timeOffset = 0
                End If
                Me.Invalidate()
            End If


        ElseIf e.KeyCode = Keys.C Then
            ' Only Ctrl+C copies. Paste is handled on key up.
            If e.Control Then
                copySelectedCues()
            End If
        ElseIf e.KeyCode = Keys.M Then
            ' Move mode lasts while M is held; Timeline_KeyUp turns it off and restores the arrow
            ' cursor.
            bMove = True
            Cursor.Current = Cursors.Hand
        End If
    End Sub

    Private Sub Timeline_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If Not e.Control Or e.Shift Then
            bMultiSelect = False
        End If
        If Not e.Alt Then
            bSkipSnap = False
        End If
        If e.KeyCode = Keys.F Then
            toggleHoldFollow(sender, e)
        End If

        If e.KeyCode = Keys.Delete Then
            delete(sender, e)
        ElseIf e.KeyCode = Keys.Home Then
            ' Home returns both the cursor and the view to time zero and reports the change.
            cursorTime = 0
            timeOffset = 0
            RaiseEvent TimeChanged(cursorTime, False)

            Me.Invalidate()
        ElseIf e.KeyCode = Keys.End Then
            ' End puts the cursor at the end of the last cue reported and scrolls so that this
            ' point sits at the right edge: a last cue at 100 with length 20 at 20 visible units
            ' gives cursor 120 and offset 100.
            If showManager.cues.getChildCount > 0 Then
                Dim listCues As New List(Of Cue)
                ' A time far past any cue, so the query gathers the cues from the whole show.
                showManager.cues.getCueAtTime(9.99999999 * 10 ^ 8, listCues)
                cursorTime = listCues(listCues.Count - 1).getLength + listCues(listCues.Count - 1).getStartTime(False)
                timeOffset = cursorTime - (Me.Width - TrackLabelWidth) / timeSpacing
                RaiseEvent TimeChanged(cursorTime, False)
                Me.Invalidate()
            End If
        ElseIf e.KeyCode = Keys.A And e.Control Then
            ' Ctrl+A selects every child of the root cue, every audio track and every marker, then
            ' redraws.
            selectAll(showManager.cues)
            RaiseEvent selectionChanged(selectedCues, selectedAudio)
            Me.Invalidate()
        ElseIf e.KeyCode = Keys.D And e.Control Then
            selectedCues.Clear()
            RaiseEvent selectionChanged(selectedCues, selectedAudio)
            Me.Invalidate()
        ElseIf e.KeyCode = Keys.V And e.Control Then
            ' Marked as handled before pasting, so the key press is not processed any further.
            e.Handled = True
            pasteCues()
        ElseIf e.KeyCode = Keys.S Then
            split(sender, e)
        ElseIf e.KeyCode = Keys.M Then
            bMove = False
            Cursor.Current = Cursors.Arrow
        End If
    End Sub

    ''' <summary>
    ''' Splits at the playback time the last cue reported under it, then rebuilds through cueMoved.
    ''' If no cue lies under it, nothing happens.
    ''' </summary>
    Private Sub split(sender As Object, e As System.EventArgs)
        Dim splitCues As New List(Of Cue)
        showManager.cues.getCueAtTime(TimeHandler.time, splitCues)
        If splitCues.Count > 0 Then
            splitCues(splitCues.Count - 1).split(TimeHandler.time)
            RaiseEvent cueMoved(showManager.cues, True, True, True, False)
        End If
    End Sub

    ''' <summary>
    ''' Each selected cue is flipped on its own, so a mixed selection stays mixed. changeCueType
    ''' reports the type of the last cue processed.
    ''' </summary>
    Private Sub toggleHoldFollow(sender As Object, e As System.EventArgs)
        Dim type As Cue.cueTypes
        For Each c As Cue In selectedCues
            If c.getCueType = Cue.cueTypes.Hold Then
                c.setCueType(Cue.cueTypes.Follow)
            Else
                c.setCueType(Cue.cueTypes.Hold)
            End If
            type = c.getCueType
        Next

        Invalidate()

        RaiseEvent changeCueType(type)
        RaiseEvent cueMoved(showManager.cues, True, True, False, False)
    End Sub

    Private Sub loadCumulativeTracking(sender As Object, e As System.EventArgs)
        If selectedCues.Count > 0 Then
            RaiseEvent loadTracking(selectedCues(selectedCues.Count - 1), Nothing, True)
        End If
    End Sub

    ''' <summary>
    ''' Markers are removed here. Cue and audio deletion is left to whoever handles the Delete
    ''' button press raised below.
    ''' </summary>
    Private Sub delete(sender As Object, e As System.EventArgs)
        For i As Integer = 0 To selectedMarkers.Count - 1
            showManager.markers.Remove(selectedMarkers(i).marker)
            markerContainers.Remove(selectedMarkers(i))
        Next

        selectedMarkers.Clear()

        RaiseEvent buttonPress(CueControlsPanel.buttonType.Delete)
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Assumes markerContainers lines up index for index with showManager.markers, which
    ''' buildMarkers guarantees and drawMarkers restores whenever the counts differ.
    ''' </summary>
    Private Sub selectAll(c As Cue)
        selectedCues.Clear()
        selectedAudio.Clear()
        selectedMarkers.Clear()
        For i As Integer = 0 To c.getChildCount - 1
            selectedCues.Add(c.getChild(i))
        Next

        For i As Integer = 0 To showManager.audioTracks.Count - 1
            selectedAudio.Add(showManager.audioTracks(i))
        Next

        For i As Integer = 0 To showManager.markers.Count - 1
            selectedMarkers.Add(markerContainers(i))
            markerContainers(i).selected = True
        Next
    End Sub
#End Region


    ''' <summary>
    ''' A double click on a marker opens it through Initialize and stops. Otherwise, below the
    ''' ruler, the cue under the pointer is found with the same row maths as mouse down and reported
    ''' through cueDoubleClicked.
    ''' </summary>
    Private Sub Timeline_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
        If PointToClient(MousePosition).X > TrackLabelWidth Then
            For Each a As markerContainer In markerContainers
                If a.bounds.Contains(e.Location) Then
                    clearTooltip()
                    a.marker.Initialize()
                    saveData("Marker Changed", FileIO.saveType.cue)
                    Return
                End If
            Next
            If e.Y > TimeHeight Then
                ' Pixel to time: at 30 px and offset 4, x 230 gives (230 − 170) / 30 + 4 = 6.
                Dim mouseTime As Double = (PointToClient(MousePosition).X - TrackLabelWidth) / timeSpacing + timeOffset
                'get cue being clicked
                Dim trackHeight As Integer = (cueHeight + cueMargin)
                Dim trackOffset As Integer = TimeHeight
                ' At y 100 the row value is (100 − 30) / 32 = 2.1875, so hitTest gets row 3 and an
                ' in-row position of 0.1875 × 32 = 6 pixels.
                Dim cueLevel As Double = (PointToClient(MousePosition).Y - trackOffset) / trackHeight
                Dim trackPos As Double = ((cueLevel - Math.Floor(cueLevel)) * trackHeight)

                Dim altCue As Cue = showManager.cues.hitTest(Math.Floor(cueLevel + 1), mouseTime, trackPos, timeSpacing)
                If Not IsNothing(altCue) Then
                    RaiseEvent cueDoubleClicked(altCue)
                End If
            End If
        End If

    End Sub

    Private Sub clearMarkerSelection()
        For Each m As markerContainer In selectedMarkers
            m.selected = False
        Next
        selectedMarkers.Clear()
    End Sub


    Private Sub Timeline_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        'data mode
        clickPoint = e.Location
        ' The beats buttons lie left of TrackLabelWidth, so after toggling or editing here the X
        ' check further down keeps the click from doing anything else.
        If beatsBounds.Contains(e.Location) Then
            showManager.cues.beatsEnabled = Not showManager.cues.beatsEnabled
            saveData("Beats Enabled", FileIO.saveType.cue)
        ElseIf beatsSettings.Contains(e.Location) And showManager.cues.beatsEnabled Then
            Dim b As New BeatsDialog(showManager.cues.BPM, showManager.cues.BeatsPerMeasure)
            If b.ShowDialog() = Windows.Forms.DialogResult.OK Then
                showManager.cues.BPM = b.BPM
                showManager.cues.BeatsPerMeasure = b.BeatsPerMeasure
                saveData("Beat Settings Changed", FileIO.saveType.cue)
            End If
        End If
        ' A middle press, or a left press in move mode, only records the x where a pan starts.
        If e.Button = Windows.Forms.MouseButtons.Middle Or (e.Button = Windows.Forms.MouseButtons.Left And bMove) Then
            offsetStart = e.Location.X
        ElseIf e.Button = Windows.Forms.MouseButtons.Left Or e.Button = Windows.Forms.MouseButtons.Right Then
            If Not hScrollBar.bounds.Contains(e.Location) Then
                'interactive mode
                ContextMenuStrip = TimelineContextMenu
                If PointToClient(MousePosition).X > TrackLabelWidth Then
                    Dim mouseTime As Double = (PointToClient(MousePosition).X - TrackLabelWidth) / timeSpacing + timeOffset
                    If e.Y <= TimeHeight Then
                        'marker section
                        Dim hitMarker As Boolean = False
                        ' Every marker under the point is selected. Without multi-select, the
                        ' other selected markers are cleared only if the hit marker was not
                        ' already selected, so pressing on a selected marker keeps the whole group
                        ' for dragging.
                        For x As Integer = 0 To markerContainers.Count - 1
                            If markerContainers(x).bounds.Contains(e.Location) Then
                                hitMarker = True
                                If Not bMultiSelect And Not markerContainers(x).selected Then
                                    clearMarkerSelection()
                                End If
                                If Not markerContainers(x).selected Then
                                    markerContainers(x).selected = True
                                    selectedMarkers.Add(markerContainers(x))

                                    DirectCast(markerMenu.Items(2), ToolStripMenuItem).Checked = markerContainers(x).marker.relativePositioning
                                End If
                                offsetStart = e.Location.X
                            End If
                        Next
                        ' A ruler click that misses every marker moves the cursor to the clicked
                        ' time at once.
                        If Not hitMarker Then
                            dragMode = hitResult.noHit
                            dragType = hitType.noHit

                            clearMarkerSelection()

                            cursorTime = mouseTime
                            RaiseEvent TimeChanged(cursorTime, False)
                        Else
                            ContextMenuStrip = markerMenu
                            dragMode = hitResult.marker
                            dragType = hitType.marker
                        End If
                    ElseIf e.Y < AudioTrackY Then
                        'cue section
                        'get cue being clicked
                        Dim trackHeight As Integer = (cueHeight + cueMargin)
                        Dim trackOffset As Integer = TimeHeight
                        Dim cueLevel As Double = (PointToClient(MousePosition).Y - trackOffset) / trackHeight
                        Dim trackPos As Double = ((cueLevel - Math.Floor(cueLevel)) * trackHeight)

                        ' The same 1-based row and in-row position maths as
                        ' Timeline_MouseDoubleClick.
                        Dim altCue As Cue = showManager.cues.hitTest(Math.Floor(cueLevel + 1), mouseTime, trackPos, timeSpacing)

                        clearMarkerSelection()

                        ' The clicked cue and its neighbours are kept for edge drags, where Alt
                        ' also changes the previous or next cue.
                        clickedCue = altCue

                        Dim nextCue As New List(Of Cue)
                        Dim previousCue As New List(Of Cue)
                        If altCue IsNot Nothing Then
                            showManager.cues.getNextCue(altCue.getStartTime(False), nextCue)
                            showManager.cues.getPreviousCue(altCue.getStartTime(False), previousCue)
                        End If

                        If nextCue.Count > 0 Then
                            clickedNextCue = nextCue.Item(0)
                        Else
                            clickedNextCue = Nothing
                        End If
                        If previousCue.Count > 0 Then
                            clickedPreviousCue = previousCue.Item(0)
                        Else
                            clickedPreviousCue = Nothing
                        End If


                        If Not IsNothing(altCue) Then
                            'clicked on cue
                            Dim hitSelected As Boolean
                            ' Without multi-select, clicking a cue outside the selection replaces
                            ' the selection, while clicking inside it keeps it so a group drag
                            ' moves all of its cues.
                            If Not bMultiSelect Then
                                selectedAudio.Clear()
                                For i As Integer = 0 To selectedCues.Count - 1
                                    If selectedCues(i).getID = altCue.getID Then
                                        hitSelected = True
                                        Exit For
                                    End If
                                Next
                                If Not hitSelected Then
                                    selectedCues.Clear()
                                End If
                            End If

                            ' Works out which part of the cue was hit (fade handle, edge or body)
                            ' from the hit point stored on the cue.
                            Dim hitPos As hitResult = getHitPosition(altCue)

                            ' Clicking adds a cue only if it shares a parent with the first
                            ' selected cue, so click-built selections stay on one nesting level.
                            hitSelected = False
                            For i As Integer = 0 To selectedCues.Count - 1
                                If selectedCues(i).getID = altCue.getID Then
                                    hitSelected = True
                                    Exit For
                                End If
                            Next
                            If Not hitSelected Then
                                If selectedCues.Count > 0 Then
                                    If selectedCues(0).getParent Is altCue.getParent Then
                                        selectedCues.Add(altCue)
                                    End If
                                Else
                                    selectedCues.Add(altCue)
                                End If
                            End If

                            ' Shift also fills in every cue that starts between the earliest and
                            ' latest selected cue.
                            If My.Computer.Keyboard.ShiftKeyDown Then
                                selectRange()
                            End If

                            ' Remembered so that mouse up can tell whether dragging moved the cue
                            ' to another nesting level.
                            startDragLevel = altCue.getLevel(0)

                            offsetStart = e.Location.X

                            ' For the five values getHitPosition returns, this chain simply copies
                            ' hitPos into dragMode.
                            If hitPos = hitResult.mainArea Then
                                dragMode = hitResult.mainArea
                            ElseIf hitPos = hitResult.fadeIn Then
                                dragMode = hitResult.fadeIn
                            ElseIf hitPos = hitResult.fadeOut Then
                                dragMode = hitResult.fadeOut
                            ElseIf hitPos = hitResult.inPoint Then
                                dragMode = hitResult.inPoint
                            ElseIf hitPos = hitResult.outPoint Then
                                dragMode = hitResult.outPoint
                            End If
                            dragType = hitType.cue
                        Else
                            dragMode = hitResult.noHit
                            dragType = hitType.noHit

                            selectedCues.Clear()
                            selectedAudio.Clear()
                        End If
                        RaiseEvent selectionChanged(selectedCues, selectedAudio)
                        Me.Invalidate()
                    ElseIf e.Y < Height - scrollBarMargin Then
                        'audio section
                        Dim hitAudio As AudioProvider = Nothing

                        clearMarkerSelection()

                        ' Audio is hit by time alone, anywhere in the strip, and the first track
                        ' whose span contains the time wins.
                        For Each a As AudioProvider In showManager.audioTracks
                            If mouseTime > a.getIn And mouseTime < a.getIn + a.getLength Then
                                hitAudio = a
                                ContextMenuStrip = audioMenu
                                Exit For
                            End If
                        Next
                        offsetStart = e.Location.X

                        If Not IsNothing(hitAudio) Then
                            If Not bMultiSelect Then
                                selectedAudio.Clear()
                                selectedCues.Clear()
                            End If
                            If Not selectedAudio.Contains(hitAudio) Then
                                selectedAudio.Add(hitAudio)
                            End If
                            ' Converts the hit into pixels relative to the block: x = (mouseTime −
                            ' in) × timeSpacing, and y from the top of the audio strip.
                            Dim hitPos As hitResult = getHitPosition(hitAudio, New Point((mouseTime - hitAudio.getIn) * timeSpacing, e.Y - AudioTrackY))

                            If hitPos = hitResult.mainArea Then
                                dragMode = hitResult.mainArea
                            ElseIf hitPos = hitResult.fadeIn Then
                                dragMode = hitResult.fadeIn
                            ElseIf hitPos = hitResult.fadeOut Then
                                dragMode = hitResult.fadeOut
                            ElseIf hitPos = hitResult.inPoint Then
                                dragMode = hitResult.inPoint
                            ElseIf hitPos = hitResult.outPoint Then
                                dragMode = hitResult.outPoint
                            End If
                            dragType = hitType.audio
                        Else
                            dragMode = hitResult.noHit
                            dragType = hitType.noHit

                            selectedCues.Clear()
                            selectedAudio.Clear()
                        End If
                        RaiseEvent selectionChanged(selectedCues, selectedAudio)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' After sorting, the first and last selected start times set the range, and every cue starting
    ''' strictly between them is added: a selection at 5 and 20 picks up cues at 8 and 12. Requires
    ''' at least one selected cue.
    ''' </summary>
    Private Sub selectRange()
        sortCuesByTime(selectedCues)

        Dim allCues As New List(Of Cue)
        ' A large time so the query collects the whole show's cues.
        showManager.cues.getCueAtTime(1000000, allCues)

        Dim minTime As Double = selectedCues.Item(0).getStartTime(False)
        Dim maxTime As Double = selectedCues.Item(selectedCues.Count - 1).getStartTime(False)

        For Each c As Cue In allCues
            Dim startTime As Double = c.getStartTime(False)
            If startTime > minTime And startTime < maxTime Then
                If Not selectedCues.Contains(c) Then
                    selectedCues.Add(c)
                End If
            End If
        Next

        sortCuesByTime(selectedCues)
    End Sub

    Dim clickedCue As Cue
    Dim clickedNextCue As Cue
    Dim clickedPreviousCue As Cue
    Dim lastx As Integer = 0
    Dim sw As New Stopwatch

    ''' <summary>
    ''' Tests the point the cue reports through getHitPoint against rectangles in cue-local pixels.
    ''' Fade handles win over edge strips, and cues with children only report mainArea.
    ''' </summary>
    Private Function getHitPosition(c As Cue) As hitResult
        Dim hit As Point = c.getHitPoint
        ' Example: length 4 at 30 px gives a 120 px block. A fade in of 1 puts its handle at x 30
        ' to 38, and the out strip covers x 112 to 120.
        Dim cueBounds As New Rectangle(0, 0, Math.Round(c.getLength * timeSpacing), cueHeight)
        Dim fadeInBounds As New Rectangle(c.getFadeIn * timeSpacing, 0, cueFadeHandle, cueFadeHandle)
        Dim fadeOutBounds As New Rectangle(cueBounds.Right - cueFadeHandle - c.getFadeOut * timeSpacing, 0, cueFadeHandle, cueFadeHandle)
        Dim inBounds As New Rectangle(cueBounds.X, cueBounds.Y, cueFadeHandle, cueBounds.Height)
        Dim outBounds As New Rectangle(cueBounds.Right - cueFadeHandle, cueBounds.Y, cueFadeHandle, cueBounds.Height)

        If c.getChildCount = 0 Then
            If fadeInBounds.Contains(hit) Then
                Return hitResult.fadeIn
            ElseIf fadeOutBounds.Contains(hit) Then
                Return hitResult.fadeOut
            ElseIf inBounds.Contains(hit) Then
                Return hitResult.inPoint
            ElseIf outBounds.Contains(hit) Then
                Return hitResult.outPoint
            Else
                Return hitResult.mainArea
            End If
        Else
            Return hitResult.mainArea
        End If
    End Function

    ''' <summary>
    ''' Audio blocks have no fade handles, so only the two edge strips and the body are told apart.
    ''' </summary>
    Private Function getHitPosition(a As AudioProvider, hit As Point) As hitResult
        Dim cueBounds As New Rectangle(0, 0, Math.Round(a.getLength * timeSpacing), cueHeight)
        Dim inBounds As New Rectangle(cueBounds.X, cueBounds.Y, cueFadeHandle, cueBounds.Height)
        Dim outBounds As New Rectangle(cueBounds.Right - cueFadeHandle, cueBounds.Y, cueFadeHandle, cueBounds.Height)

        If inBounds.Contains(hit) Then
            Return hitResult.inPoint
        ElseIf outBounds.Contains(hit) Then
            Return hitResult.outPoint
        Else
            Return hitResult.mainArea
        End If
    End Function

    Private Sub Timeline_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        'set appropriate tooltip
        If beatsBounds.Contains(e.Location) Then
            setToolTip("Toggle between seconds, and beats as measure of time.", e.Location, False)
        ElseIf showManager.cues.beatsEnabled And beatsSettings.Contains(e.Location) Then
            setToolTip("Adjust bpm and beats per measure.", e.Location, False)
        ElseIf New Rectangle(0, 0, beatsBounds.X, TimeHeight).Contains(e.Location) Then
            If showManager.cues.beatsEnabled Then
                setToolTip("Selected time in Measues:Beats.", e.Location, False)
            Else
                setToolTip("Selected time in Hours:Minutes:Seconds.", e.Location, False)
            End If
        ElseIf e.Location.X > TrackLabelWidth And e.Location.Y < TimeHeight Then
            setToolTip("Click to set time, drag to scrub.", e.Location, False)
        End If

        ' Moves are processed at most once every 33 ms, about 30 per second, and only when x
        ' changed; vertical-only moves are ignored.
        If Not sw.IsRunning Then
            sw.Start()
        End If
        If sw.ElapsedMilliseconds >= 33 Then
            sw.Restart()
            If e.X <> lastx Then
                lastx = e.X

                Dim scrubbing As Boolean = False
                If e.Button = Windows.Forms.MouseButtons.Middle Or (e.Button = Windows.Forms.MouseButtons.Left And bMove) Then
                    Cursor.Current = Cursors.Hand
                ElseIf e.Button = Windows.Forms.MouseButtons.Left Then
                    If Not hScrollBar.dragging Then
                        If bScrolling Then
                            ' Panning moves the view by the drag distance in time, and is clamped
                            ' at time zero.
                            If timeOffset + (offsetStart - e.X) / timeSpacing >= 0 Then
                                timeOffset += (offsetStart - e.X) / timeSpacing
                                offsetStart = e.X
                            Else
                                timeOffset = 0
                                offsetStart = e.X
                            End If
                        ElseIf dragType = hitType.cue Then
                            If selectedCues.Count > 0 Then
                                ' Dragging right makes the delta negative, which lengthens the
                                ' fade in: 15 px right at 30 px adds 0.5.
                                If dragMode = hitResult.fadeIn Then
                                    Dim fadeIn As Double = clickedCue.getFadeIn
                                    clickedCue.setFadeIn(fadeIn - (offsetStart - e.X) / timeSpacing)

                                    offsetStart = e.X
                                ElseIf dragMode = hitResult.fadeOut Then
                                    ' For the fade out the sign is reversed: dragging left
                                    ' lengthens it.
                                    Dim fadeOut As Double = clickedCue.getFadeOut
                                    clickedCue.setFadeOut(fadeOut + (offsetStart - e.X) / timeSpacing)

                                    offsetStart = e.X
                                ElseIf dragMode = hitResult.inPoint Then
                                    ' With Alt, the previous cue's length follows the same delta
                                    ' so the two cues stay joined. It is only applied while that
                                    ' length stays above the show's minimum.
                                    If My.Computer.Keyboard.AltKeyDown And clickedPreviousCue IsNot Nothing Then
                                        Dim prevLength As Double = clickedPreviousCue.getLength
                                        If prevLength - (offsetStart - e.X) / timeSpacing > showManager.cues.minLength Then
                                            clickedPreviousCue.setLength(prevLength - (offsetStart - e.X) / timeSpacing)
                                        End If
                                    End If

                                    Dim inPoint As Double = clickedCue.getStartTime(True)
                                    Dim length As Double = clickedCue.getLength
                                    clickedCue.setStartTime(inPoint - (offsetStart - e.X) / timeSpacing, False)
                                    clickedCue.setLength(length + (offsetStart - e.X) / timeSpacing)
                                    offsetStart = e.X
                                ElseIf dragMode = hitResult.outPoint Then
                                    ' The length only changes while it stays above minLength. When
                                    ' a step is rejected, offsetStart is not advanced, so the
                                    ' withheld distance is applied once the drag turns back.
                                    Dim outPoint As Double = clickedCue.getLength
                                    If My.Computer.Keyboard.AltKeyDown And clickedNextCue IsNot Nothing Then
                                        Dim inPoint As Double = clickedNextCue.getStartTime(True)
                                        Dim length As Double = clickedNextCue.getLength
                                        clickedNextCue.setStartTime(inPoint - (offsetStart - e.X) / timeSpacing, False)
                                        clickedNextCue.setLength(length + (offsetStart - e.X) / timeSpacing)
                                    End If
                                    ' With Alt, the next cue's start moved by the same delta
                                    ' above, and its length by the opposite amount, so its end
                                    ' stays put.
                                    If outPoint - (offsetStart - e.X) / timeSpacing > showManager.cues.minLength Then
                                        clickedCue.setLength(outPoint - (offsetStart - e.X) / timeSpacing)
                                        offsetStart = e.X
                                    End If
                                ElseIf dragMode = hitResult.mainArea Then
                                    ' Every selected cue moves by the same delta, and a nesting
                                    ' change is then checked for each one against the row under
                                    ' the mouse.
                                    Dim moveCue As Cue
                                    For Each moveCue In selectedCues
                                        moveCue.setStartTime(moveCue.getStartTime(True) - (offsetStart - e.X) / timeSpacing, False)

                                        'level changes
                                        Dim cueLevel As Integer = moveCue.getLevel(0)
                                        Dim trackHeight As Integer = (cueHeight + cueMargin)
                                        Dim trackOffset As Integer = TimeHeight

                                        ' Same row formula as mouse down. A row below the cue's
                                        ' current level pushes it into a child level, and a row
                                        ' above lifts it to the parent level; this only happens
                                        ' with nesting enabled.
                                        Dim altCuePos As Integer = Math.Floor((PointToClient(MousePosition).Y - trackOffset) / trackHeight) + 1
                                        If showManager.settings.allowCueNesting Then
                                            If altCuePos > cueLevel Then
                                                moveCue.moveToChildLevel(selectedCues)
                                            ElseIf altCuePos < cueLevel Then
                                                moveCue.moveToParentLevel()
                                            End If
                                        End If
                                    Next
                                    offsetStart = e.X
                                End If
                            End If
                        ElseIf dragType = hitType.audio Then
                            If selectedAudio.Count > 0 Then
                                ' Edge drags only act on the last selected audio track.
                                If dragMode = hitResult.inPoint Then
                                    Dim inPoint As Double = selectedAudio.Item(selectedAudio.Count - 1).getIn
                                    Dim length As Double = selectedAudio.Item(selectedAudio.Count - 1).getLength
                                    Dim offset As Double = selectedAudio.Item(selectedAudio.Count - 1).getOffset
                                    Dim delta As Double = (offsetStart - e.X) / timeSpacing
                                    ' The in point, length and offset change only while offset +
                                    ' delta stays negative; otherwise the offset is set to 0 and
                                    ' the in point and length are left alone.
                                    If offset + delta < 0 Then
                                        selectedAudio.Item(selectedAudio.Count - 1).setIn(inPoint - delta)
                                        selectedAudio.Item(selectedAudio.Count - 1).setLength(length + delta)
                                        selectedAudio.Item(selectedAudio.Count - 1).setOffset(offset + delta)
                                    Else
                                        selectedAudio.Item(selectedAudio.Count - 1).setOffset(0)
                                    End If
                                    offsetStart = e.X
                                ElseIf dragMode = hitResult.outPoint Then
                                    ' The out edge uses the cue minimum length as its lower limit,
                                    ' and like cue out edges it holds offsetStart while a step is
                                    ' rejected.
                                    Dim length As Double = selectedAudio.Item(selectedAudio.Count - 1).getLength
                                    If length - (offsetStart - e.X) / timeSpacing > showManager.cues.minLength Then
                                        selectedAudio.Item(selectedAudio.Count - 1).setLength(length - (offsetStart - e.X) / timeSpacing)
                                        offsetStart = e.X
                                    End If
                                ElseIf dragMode = hitResult.mainArea Then
                                    For Each a As AudioProvider In selectedAudio
                                        a.setIn(a.getIn - (offsetStart - e.X) / timeSpacing)
                                    Next
                                    offsetStart = e.X
                                End If
                            End If
                        ElseIf dragType = hitType.marker Then
                            ' Every selected marker moves by the same time delta.
                            For Each m As markerContainer In selectedMarkers
                                Dim markerTime As Double = m.marker.getTime()
                                m.marker.setTime(markerTime - (offsetStart - e.X) / timeSpacing)
                            Next

                            offsetStart = e.X
                        ElseIf PointToClient(MousePosition).X > TrackLabelWidth And clickPoint.Y < TimeHeight Then
                            cursorTime = (PointToClient(MousePosition).X - TrackLabelWidth) / timeSpacing + timeOffset
                            scrubbing = True
                        ElseIf e.Location.X <= TrackLabelWidth Then
                            cursorTime = timeOffset
                        End If
                    End If
                End If
                If scrubbing Then
                    ' The first scrub event passes at once because the stopwatch is not running
                    ' yet; after that TimeChanged fires at most every 50 ms, on top of the 33 ms
                    ' move gate.
                    If scrubGate.ElapsedMilliseconds > 50 Or Not scrubGate.IsRunning Then
                        RaiseEvent TimeChanged(cursorTime, scrubbing)
                        Me.Invalidate()
                        scrubGate.Reset()
                        scrubGate.Start()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps the view following an externally set time without raising TimeChanged. A time past the
    ''' right edge puts it 1 unit from the left edge: 20 visible units, offset 0 and t 25 give
    ''' offset 24.
    ''' </summary>
    Public Sub setTime(t As Double)
        If Not t = cursorTime Then
            If t > (Width - TrackLabelWidth) / timeSpacing + timeOffset Then
                timeOffset = t - 1
            ElseIf t < timeOffset Then
                ' For a time left of the view the same one-unit lead is used, clamped at zero.
                If t - 1 > 0 Then
                    timeOffset = t - 1
                Else
                    timeOffset = 0
                End If
            End If

            cursorTime = t
        End If
    End Sub

    ''' <summary>
    ''' Ends any drag. Body drags report cueMoved when the level changed or the mouse moved since
    ''' the press, edge and fade drags always report and save, and marker drags save.
    ''' </summary>
    Private Sub Timeline_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        Snap = Nothing
        bScrolling = False
        ' A body drag is counted as a move only when the level changed or the release point
        ' differs from clickPoint, so a plain click does not trigger cueMoved.
        If dragMode = hitResult.mainArea Then
            If selectedCues.Count > 0 Then
                If selectedCues.Item(selectedCues.Count - 1).getLevel(0) <> startDragLevel Then
                    RaiseEvent cueMoved(selectedCues.Item(0), True, True, True, False)
                ElseIf e.Location <> clickPoint Then
                    RaiseEvent cueMoved(selectedCues.Item(0), True, True, True, False)
                End If
            End If

            dragMode = hitResult.noHit
            If dragType = hitType.audio Then
                saveData("Audio Moved", FileIO.saveType.audio)
            End If
        ElseIf dragMode = hitResult.fadeIn Or dragMode = hitResult.fadeOut Or dragMode = hitResult.inPoint Or dragMode = hitResult.outPoint Then
            ' Out-edge and fade-out changes are reported with the rebuild flag set; in-edge and
            ' fade-in changes are reported without it.
            If dragType = hitType.cue Then
                If selectedCues.Count > 0 Then
                    If dragMode = hitResult.fadeOut Or dragMode = hitResult.outPoint Then
                        RaiseEvent cueMoved(showManager.cues, True, True, True, True)
                    Else
                        RaiseEvent cueMoved(showManager.cues, True, True, False, True)
                    End If
                End If
            End If
            If dragType = hitType.audio Then
                saveData("Audio In/Out Modified", FileIO.saveType.audio)
            Else
                saveData("Cue In/Out Modified", FileIO.saveType.cue)
            End If
        ElseIf dragType = hitType.marker Then
            saveData("Marker Changed", FileIO.saveType.cue)
        End If

        ' Resets the scrub throttle so that the next scrub's first TimeChanged is not delayed.
        If scrubGate.IsRunning Then
            scrubGate.Stop()
            scrubGate.Reset()
        End If
    End Sub

    ''' <summary>
    ''' The wheel changes the scale by 10 percent of its current value, so zooming in from 1 goes
    ''' 1.1, 1.21, and zooming out goes 0.9, giving spacings of 33 and 27 pixels. The view is then
    ''' recentred halfway toward the cursor as in Timeline_KeyDown.
    ''' </summary>
    Private Sub Timeline_MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        If e.Delta > 0 Then
            drawScale += drawScale * 0.1
        Else
            drawScale -= drawScale * 0.1
        End If

        If drawScale <= 0 Then
            drawScale = 0.1
        Else
            timeSpacing = baseTimeSpacing * drawScale

            Dim desiredTimeOffset As Double = cursorTime - (Me.Width - TrackLabelWidth) / timeSpacing / 2
            Dim timeOffset As Double = Me.timeOffset
            If Not timeOffset = desiredTimeOffset Then
                timeOffset += (desiredTimeOffset - timeOffset) * 0.5
            End If
            Me.timeOffset = timeOffset
            If Me.timeOffset < 0 Then
                Me.timeOffset = 0
            End If
        End If
    End Sub

    Dim bCursorSet As Boolean
    Dim lastTime As Double
    Private Sub Timeline_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Try
            startPaintTimer()
            bCursorSet = False
            effectTracking.Clear()
            ' 30 / 5 gives an upper bound of 6, so seven empty effect lanes are prepared for each
            ' frame.
            For i As Integer = 0 To cueHeight / (effectHeight + 1)
                effectTracking.Add(Guid.Empty)
            Next

            ' The simplified interface turns off anti-aliasing and uses faster compositing and
            ' text rendering.
            If showManager.settings.simplifyInterface Then
                e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.None
                e.Graphics.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
                e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
            Else
                e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                e.Graphics.CompositingQuality = Drawing2D.CompositingQuality.Default
                e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.SystemDefault
            End If

            BuildFrames(e.Graphics)

            ' DrawCues and drawAudio set bCursorSet when the pointer is over a handle. If neither
            ' did, the cursor goes back to the default.
            If Not bCursorSet Then
                Me.Cursor = Cursors.Default
            End If

            'flag event for LED update
            If Not lastTime = TimeHandler.time Then
                ' The frame-change call runs once per distinct playback time, not on every
                ' repaint.
                lastTime = TimeHandler.time
                showManager.api.onFrameChange(TimeHandler.time)
            End If
            ' The base container paints afterwards, so its controls, such as the zoom buttons,
            ' appear above the timeline.
            MyBase.container_Paint(sender, e)
            stopPaintTimer()
        Catch ex As Exception
            ' Any failure while drawing is logged, and the frame is abandoned without the
            ' exception propagating.
            Log.logError(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Old-to-new effect ID pairs for the current paste, filled by duplicateCue and used to
    ''' redirect kill-effect references.
    ''' </summary>
    Dim effectIDs As New List(Of idSwap)
    Private Structure idSwap
        Dim oldID As Guid
        Dim newID As Guid
    End Structure

    ''' <summary>
    ''' Effect snapshot of the previously visited cue in DrawCues. It is used to place the end mark
    ''' of an effect that stops before the current cue.
    ''' </summary>
    Dim lastEffects As New List(Of EffectData)

    ''' <summary>
    ''' Order matters: background, ruler, audio, cue rows, cues, selected cues again, grid, markers
    ''' and cursor. The label column is filled last so that anything scrolled left of
    ''' TrackLabelWidth is covered.
    ''' </summary>
    Private Sub BuildFrames(ByVal gr As Graphics)
        Dim stringformat As New StringFormat
        Dim scrollAdjust As Double = timeOffset * timeSpacing
        stringformat.Alignment = StringAlignment.Center

        'draw bg
        scrollBarMargin = Me.Height - hScrollBar.bounds.Top + 8
        ' The zoom buttons are squares 4 px smaller than the strip, at the bottom right, and the
        ' scroll bar spans from the label column to the plus button. With height 400 and a scroll
        ' bar top at 380, the strip is 28 px and the buttons are 24 px.
        ZoomMinusButton.Bounds = New Rectangle(Width - (scrollBarMargin - 2) - drawMargin, Height - (scrollBarMargin - 2), scrollBarMargin - 4, scrollBarMargin - 4)
        ZoomPlusButton.Bounds = New Rectangle(ZoomMinusButton.Bounds.X - (scrollBarMargin - 2), Height - (scrollBarMargin - 2), scrollBarMargin - 4, scrollBarMargin - 4)
        hScrollBar.drawRect = New Rectangle(TrackLabelWidth, (Height - scrollBarMargin), Width - TrackLabelWidth - (Width - ZoomPlusButton.Bounds.X), scrollBarMargin)

        Dim cueRect As New Rectangle(TrackLabelWidth, 0, Width - TrackLabelWidth, Height - scrollBarMargin)
        gr.FillRectangle(New SolidBrush(bgColor), New Rectangle(0, 0, Width, Height))

        'draw time
        Dim timeRectBeat As New Rectangle(cueRect.X, cueRect.Y, cueRect.Width, TimeHeight * 0.5)
        ' The ruler has two halves: the upper one for time labels and the lower one for tick
        ' marks.
        Dim timeRectMeasure As New Rectangle(cueRect.X, TimeHeight * 0.5, cueRect.Width, TimeHeight * 0.5)
        gr.FillRectangle(uiElements.PanelLight, timeRectBeat)
        gr.FillRectangle(uiElements.PanelMid, timeRectMeasure)

        'audio track
        Dim audioTrackRect As New Rectangle(cueRect.X, cueRect.Bottom - AudioTrackHeight, cueRect.Width, AudioTrackHeight)
        gr.FillRectangle(uiElements.PanelMid, audioTrackRect)
        ' Stored for Timeline_MouseDown, which treats clicks below it as audio hits.
        AudioTrackY = audioTrackRect.Y
        drawAudio(gr, audioTrackRect.Y)

        'draw tracks
        Dim trackRect As New Rectangle(cueRect.X, timeRectMeasure.Bottom, cueRect.Width, cueRect.Height - timeRectMeasure.Bottom - AudioTrackHeight)
        gr.FillRectangle(New SolidBrush(trackColor), trackRect)

        'track markers
        Dim y As Integer = TimeHeight
        Do While y <= trackRect.Height - AudioTrackHeight
            y += cueHeight
            Dim tr As New Rectangle(cueRect.X, y, cueRect.Width, cueMargin)
            y += cueMargin
        Loop

        'draw cues
        DrawCues(gr, trackRect.Y, showManager.cues)

        ' Selected cues are drawn again at their own row on top of everything else, with effect
        ' lanes skipped so the lane bookkeeping is not run a second time.
        If selectedCues.Count > 0 Then
            For Each c As Cue In selectedCues
                DrawCues(gr, trackRect.Y, c, getLevel(c), False, True)
            Next
        End If

        'calc max time
        MaxTime = showManager.cues.getLength

        For i As Integer = 0 To showManager.audioTracks.Count - 1
            If showManager.audioTracks.Item(i).getLength + showManager.audioTracks.Item(i).getIn > MaxTime Then
                MaxTime = showManager.audioTracks.Item(i).getLength + showManager.audioTracks.Item(i).getIn
            End If
        Next

        ' Example: cues ending at 100 and audio ending at 120 give MaxTime round(120 × 1.3) = 156.
        MaxTime = Round(MaxTime * 1.3)

        ' The scroll range is the pixel position of MaxTime beyond the current offset, and it is
        ' only reassigned when that value changes.
        If hScrollBar.Max <> timeToPixel(MaxTime + timeOffset) Then
            hScrollBar.Max = timeToPixel(MaxTime + timeOffset)
        End If


        'secondSpacing is equal to the division of time subdivisions - the first value is desired spacing (in pixels) between secondmarkers
        Dim secondSpacing As Double
        ' Aims for a label every 5 / drawScale units. When zoomed in past 5 the interval snaps to
        ' 1, 0.5, 0.25, 0.125 or 0.0625: scale 8 gives 0.625, shown as 1, and scale 12 gives 0.42,
        ' shown as 0.5.
        If drawScale > 5 Then
            secondSpacing = Math.Round(5 / drawScale, 4)
            If secondSpacing > 0.5 Then
                secondSpacing = 1
            ElseIf secondSpacing > 0.25 Then
                secondSpacing = 0.5
            ElseIf secondSpacing > 0.125 Then
                secondSpacing = 0.25
            ElseIf secondSpacing > 0.0625 Then
                secondSpacing = 0.125
            Else
                secondSpacing = 0.0625
            End If
        Else
            ' When zoomed out the interval is a whole number with banker's rounding: scale 1 gives
            ' 5, scale 2 gives 2.5, rounded to 2, and scale 0.5 gives 10.
            secondSpacing = Math.Round(5 / drawScale, 0)
        End If

        'draw time markers
        Dim pen As New Pen(New SolidBrush(Color.FromArgb(50, Color.Black)), 1)
        pen.DashStyle = Drawing2D.DashStyle.Dash
        stringformat.Alignment = StringAlignment.Near

        ' Example: width 600 at 30 px gives 20 units, so with offset 12 the loop ends at 32. The
        ' start is 10 percent of the span earlier, floored to the interval: floor(10 / 5) × 5 =
        ' 10, giving ticks at 10, 15, … 30.
        Dim endTime As Double = timeOffset + Width / timeSpacing
        Dim temp As Double = Math.Floor((Math.Floor((timeOffset - (endTime - timeOffset) * 0.1) / secondSpacing)) * secondSpacing)
        For x = temp To endTime Step secondSpacing
            If x > timeOffset - 10 And x < timeOffset + Width / timeSpacing Then
                ' A negative tick is pulled to zero, and because x is the loop variable the
                ' following ticks continue on from zero.
                If x < 0 Then
                    x = 0
                End If

                ' Same mapping as timeToPixel, truncated instead of rounded.
                Dim xTime As Integer = x * timeSpacing + cueRect.X - scrollAdjust
                gr.DrawString(secondsToHMS(x), New Font("Arial", 8), uiElements.LightText, New Point(xTime, TimeHeight - 13), stringformat)
                gr.DrawLine(New Pen(uiElements.ControlNormal, 1), New Point(xTime + 1, Math.Round(TimeHeight * 0.75)), New Point(xTime + 1, TimeHeight))
                ' Ticks at or left of the view edge get a label but no dashed grid line through
                ' the tracks.
                If x > timeOffset Then
                    gr.DrawLine(pen, New Point(xTime, trackRect.Y), New Point(xTime, Me.Height))
                End If
            End If
        Next

        'draw marker indicators
        drawMarkers(gr)

        'draw cursor
        Dim cursorPos As Double = TimeHandler.time * timeSpacing + cueRect.X

        ' The line is drawn at the playback time but only while the panel's cursorTime is past the
        ' left edge of the view.
        If cursorTime > timeOffset Then
            'flash cursor if it's active
            If TimeHandler.state = TimeHandler.playState.Playing Then
                ' Millisecond / 500 rounds to 0, 1 or 2, so the line is bright for roughly the
                ' first and last quarter of each second and dim in the middle half.
                If (CInt(DateTime.Now.Millisecond / 500) Mod 2) = 0 Then
                    gr.DrawLine(New Pen(uiElements.ControlSelect), New Point(cursorPos - scrollAdjust, 0), New Point(cursorPos - scrollAdjust, Me.Height))
                Else
                    gr.DrawLine(New Pen(uiElements.ControlSelectDim), New Point(cursorPos - scrollAdjust, 0), New Point(cursorPos - scrollAdjust, Me.Height))
                End If
            Else
                gr.DrawLine(New Pen(uiElements.ControlSelect), New Point(cursorPos - scrollAdjust, 0), New Point(cursorPos - scrollAdjust, Me.Height))
            End If

            'draw triangle
            Dim Tri(4) As Point
            ' A five-point pointer 12 px wide whose tip reaches 65 percent of the ruler height,
            ' about 20 px.
            Dim triPoint As New Point(cursorPos - scrollAdjust, 0)
            Tri(0) = New Point(triPoint.X - 6, triPoint.Y)
            Tri(1) = New Point(triPoint.X + 6, triPoint.Y)
            Tri(2) = New Point(triPoint.X + 6, triPoint.Y + Math.Round(TimeHeight * 0.4))
            Tri(3) = New Point(triPoint.X, triPoint.Y + Math.Round(TimeHeight * 0.65))
            Tri(4) = New Point(triPoint.X - 6, triPoint.Y + Math.Round(TimeHeight * 0.4))
            gr.FillPolygon(uiElements.ControlSelect, Tri)

        End If

        'overlay black for trackLabels and time
        gr.FillRectangle(New SolidBrush(bgColor), New Rectangle(0, 0, TrackLabelWidth, Height))
        ' The Cues and Audio labels sit on opaque fills that cover any cue or waveform scrolled
        ' left of TrackLabelWidth.
        Dim leftRectTrack As New Rectangle(0, trackRect.Y, TrackLabelWidth, trackRect.Height)
        gr.FillRectangle(New SolidBrush(trackLabelColor), leftRectTrack)
        gr.DrawString("Cues", New Font("Arial", 10), uiElements.LightText, New Point(12, leftRectTrack.Y), stringformat)

        Dim leftRectAudio As New Rectangle(0, audioTrackRect.Y, TrackLabelWidth, audioTrackRect.Height)
        gr.FillRectangle(New SolidBrush(audioTrackLabelColor), leftRectAudio)
        gr.DrawString("Audio", New Font("Arial", 10), uiElements.LightText, New Point(12, leftRectAudio.Y), stringformat)

        Dim leftRectTime As New Rectangle(0, 0, TrackLabelWidth, TimeHeight)
        gr.FillRectangle(New SolidBrush(timeColor), leftRectTime)
        ' The readout shows cursorTime, formatted as time or as measures and beats.
        gr.DrawString(secondsToHMS(cursorTime), New Font("Arial", 12), uiElements.LightText, New Point(12, 5))

        'overlay beat toggle
        If showManager.cues.beatsEnabled Then
            ' The settings button is only drawn while beats are enabled, which matches the check
            ' in Timeline_MouseDown.
            uiElements.addRoundedRectangle(beatsBounds, gr, uiElements.ControlSelect, Pens.Black, "Beats", uiElements.DarkText, Nothing)
            uiElements.addRoundedRectangle(beatsSettings, gr, uiElements.ContentLight, Pens.Black, showManager.cues.BPM & "bpm", Nothing, Nothing)
        Else
            uiElements.addRoundedRectangle(beatsBounds, gr, uiElements.ContentLight, Pens.Black, "Beats", Nothing, Nothing)
        End If

        ' Repaints the bottom strip behind the scroll bar and zoom buttons, which the base
        ' container draws afterwards.
        gr.FillRectangle(uiElements.PanelLight, New Rectangle(0, Me.Height - scrollBarMargin, Me.Width, scrollBarMargin))

    End Sub


    ''' <summary>
    ''' Draws c and then recurses into its children. A cue with no parent, which is the root, is not
    ''' drawn itself, so its children appear at level 0. Each drawn cue raises level by one before
    ''' its children, so children sit one row below their parent while siblings share a row.
    ''' </summary>
    Private Sub DrawCues(gr As Graphics, drawY As Integer, c As Cue, Optional level As Integer = 0, Optional parentSelected As Boolean = False, Optional skipEffects As Boolean = False)
        Dim mouseLocation As Point = PointToClient(Cursor.Position)

        Dim drawStart As Double = c.getStartTime(False)
        Dim drawPos As Double = drawStart * timeSpacing + TrackLabelWidth - timeOffset * timeSpacing
        Dim timeCursor As Double = TimeHandler.time * timeSpacing + TrackLabelWidth - timeOffset * timeSpacing
        ' Row y is drawY + level × 32. Example: start 6 at 30 px with offset 4 gives x = 6 × 30 +
        ' 170 − 120 = 230.
        Dim cueRect As New Rectangle(drawPos, drawY + level * (cueHeight + cueMargin), Math.Round(c.getLength * timeSpacing), cueHeight)

        Dim drawEffectTracking As New List(Of Rectangle)
        Dim effectDrawPoint As Integer = cueRect.Bottom + 1

        ' Effects active at this cue. The lane code compares them with the lanes left by earlier
        ' cues in the traversal.
        Dim currentEffects As List(Of EffectData) = c.getEffectSnapshotData

        ' A lane is freed when its effect is not in this cue's snapshot. A white end mark is
        ' placed where that effect ended, taken from the previous cue's effects, or at this cue's
        ' start if it ended later than that.
        If Not skipEffects Then
            'remove finished effects
            For i As Integer = 0 To effectTracking.Count - 1
                If Not effectTracking(i) = Guid.Empty Then
                    Dim match As Boolean = False
                    For j As Integer = 0 To currentEffects.Count - 1
                        If effectTracking(i) = currentEffects.Item(j).id Then
                            match = True
                            Exit For
                        End If
                    Next

                    If Not match Then
                        For j As Integer = 0 To lastEffects.Count - 1
                            If lastEffects.Item(j).id = effectTracking(i) Then
                                If lastEffects.Item(j).start + lastEffects.Item(j).length < c.getStartTime(False) Then
                                    drawEffectTracking.Add(New Rectangle(timeToPixel(lastEffects.Item(j).start + lastEffects.Item(j).length), effectDrawPoint + i * effectHeight, effectHeight, effectHeight))
                                Else
                                    drawEffectTracking.Add(New Rectangle(cueRect.X, effectDrawPoint + i * effectHeight, effectHeight, effectHeight))
                                End If
                                Exit For
                            End If
                        Next
                        effectTracking(i) = Guid.Empty
                    End If
                End If
            Next

            'add new effects
            For i As Integer = 0 To currentEffects.Count - 1
                ' The outer loop only repeats the same search: each new effect takes the lowest
                ' free lane at most once, and is not shown when all seven lanes are taken.
                Dim added As Boolean = False
                For j As Integer = 0 To effectTracking.Count - 1
                    If Not effectTracking.Contains(currentEffects.Item(i).id) Then
                        For cnt As Integer = 0 To effectTracking.Count - 1
                            If effectTracking(cnt) = Guid.Empty Then
                                effectTracking(cnt) = currentEffects.Item(i).id
                                added = True
                                Exit For
                            End If
                        Next

                        If added Then
                            Exit For
                        End If
                    End If
                Next
            Next
        End If

        'mark selected cues
        Dim isSelected As Boolean
        ' Only cues that overlap the visible time window are drawn. Their children are visited
        ' only through this branch, so children of an off-screen cue are skipped too.
        If drawStart + c.getLength > timeOffset And drawStart < timeOffset + Width / timeSpacing Then


            Dim ro As Double = c.getFadeIn * timeSpacing
            Dim rx As Double = c.getFadeOut * timeSpacing

            ' The parentless root is not drawn and keeps level unchanged for its children.
            If Not IsNothing(c.getParent) Then

                If selectedCues.Count > 0 Then
                    For i As Integer = selectedCues.Count - 1 To 0 Step -1
                        If selectedCues(i) Is c Then
                            isSelected = True
                        End If
                    Next
                End If
                ' Cues narrower than 2 px are skipped but still pass their level on to their
                ' children.
                If cueRect.Width > 1 Then
                    Dim drawRect As SolidBrush = Nothing

                    ' Hold cues and parent cues use content colours, and Follow cues use a
                    ' per-channel average of ContentLight and ControlSelectDim. A selected parent
                    ' overrides this, and a cue being rebuilt overrides everything.
                    If c.getCueType = Cue.cueTypes.Hold Or c.getChildCount > 0 Then
                        If isSelected Then
                            drawRect = uiElements.ContentLight
                        ElseIf c.getChildCount > 0 Then
                            drawRect = uiElements.ContentDim
                        Else
                            drawRect = uiElements.ContentLight
                        End If
                    ElseIf c.getCueType = Cue.cueTypes.Follow Then
                        If isSelected Then
                            Dim bx As Color = uiElements.ContentLight.Color
                            Dim by As Color = uiElements.ControlSelectDim.Color
                            ' The channels are widened to Integer before adding so the sum cannot
                            ' overflow a byte: 200 and 100 give 150.
                            Dim x As Color = System.Drawing.Color.FromArgb((CInt(bx.R) + by.R) / 2, (CInt(bx.G) + by.G) / 2, (CInt(bx.B) + by.B) / 2)
                            drawRect = New SolidBrush(x)
                        Else
                            Dim bx As Color = uiElements.ContentLight.Color
                            Dim by As Color = uiElements.ControlSelectDim.Color
                            Dim x As Color = System.Drawing.Color.FromArgb((CInt(bx.R) + by.R) / 2, (CInt(bx.G) + by.G) / 2, (CInt(bx.B) + by.B) / 2)
                            drawRect = New SolidBrush(x)
                        End If
                    End If

                    If parentSelected Then
                        drawRect = uiElements.ControlSelectDim
                    End If

                    If c.rebuilding Then
                        drawRect = uiElements.ContentDim
                    End If

                    gr.FillRectangle(drawRect, cueRect)

                    ' Cues that are not tracking get a thick outline in the hold colour.
                    If Not c.getTracking Then
                        gr.DrawRectangle(New Pen(uiElements.HoldNormal, 2), cueRect)
                    End If

                    Dim lg As Drawing2D.LinearGradientBrush = Nothing

                    ' Only leaf cues show fade gradients, edge strips, fade handles and hover
                    ' cursors, matching getHitPosition, which only reports these parts for cues
                    ' without children.
                    If c.getChildCount = 0 Then
                        If ro > 1 Then
                            lg = New Drawing2D.LinearGradientBrush(New Point(cueRect.X, cueRect.Y), New Point(cueRect.X + ro, cueRect.Y), uiElements.ContentDark.Color, Color.FromArgb(30, 0, 0, 0))
                            gr.FillRectangle(lg, New Rectangle(cueRect.Location, New Size(ro, cueRect.Height)))
                        End If
                        If rx > 1 Then
                            lg = New Drawing2D.LinearGradientBrush(New Point(cueRect.Right, cueRect.Y), New Point(cueRect.Right - rx, cueRect.Y), uiElements.ContentDark.Color, Color.FromArgb(30, 0, 0, 0))
                            gr.FillRectangle(lg, New Rectangle(New Point(cueRect.Right - rx, cueRect.Y), New Size(rx, cueRect.Height)))
                        End If

                        Dim inRect As New Rectangle(cueRect.X, cueRect.Y, cueFadeHandle, cueRect.Height)
                        Dim outRect As New Rectangle(cueRect.Right - cueFadeHandle, cueRect.Y, cueFadeHandle, cueRect.Height)

                        Dim fadeInRect As New Rectangle(cueRect.X + ro, cueRect.Y, cueFadeHandle, cueFadeHandle)
                        Dim fadeOutRect As New Rectangle(cueRect.Right - rx - cueFadeHandle, cueRect.Y, cueFadeHandle, cueFadeHandle)

                        gr.FillRectangle(New SolidBrush(Color.FromArgb(50, Color.White)), inRect)
                        gr.FillRectangle(New SolidBrush(Color.FromArgb(50, Color.White)), outRect)

                        ' The first handle under the pointer during a paint claims the cursor, and
                        ' the later checks in this paint are skipped once bCursorSet is true.
                        If Not bCursorSet Then
                            If cueRect.Contains(mouseLocation) Then
                                If fadeInRect.Contains(mouseLocation) Then
                                    Cursor = New Cursor(My.Resources.FadeCursorRight.Handle)
                                    bCursorSet = True
                                    setToolTip("Drag to adjust cue fade in time.", mouseLocation, False)
                                ElseIf fadeOutRect.Contains(mouseLocation) Then
                                    Cursor = New Cursor(My.Resources.FadeCursorLeft.Handle)
                                    bCursorSet = True
                                    setToolTip("Drag to adjust cue fade out time.", mouseLocation, False)
                                ElseIf inRect.Contains(mouseLocation) Then
                                    Cursor = New Cursor(My.Resources.CueCursorLeft.Handle)
                                    bCursorSet = True
                                    setToolTip("Drag to adjust cue in point.", mouseLocation, False)
                                ElseIf outRect.Contains(mouseLocation) Then
                                    Cursor = New Cursor(My.Resources.CueCursorRight.Handle)
                                    bCursorSet = True
                                    setToolTip("Drag to adjust cue length.", mouseLocation, False)
                                Else
                                    setToolTip("Drag to move cue.", mouseLocation, False)
                                End If
                            End If
                        End If

                        ' Small triangles mark the fade handles at the ends of the fade ramps.
                        gr.FillPolygon(uiElements.ControlSelect, New Point() {New Point(cueRect.X + ro, cueRect.Y), New Point(cueRect.X + ro + cueFadeHandle, cueRect.Y), New Point(cueRect.X + ro, cueRect.Y + cueFadeHandle)})
                        gr.FillPolygon(uiElements.ControlSelect, New Point() {New Point(cueRect.Right - rx, cueRect.Y), New Point(cueRect.Right - cueFadeHandle - rx, cueRect.Y), New Point(cueRect.Right - rx, cueRect.Y + cueFadeHandle)})
                    End If


                    'show effects

                    If Not skipEffects Then
                        ' Each occupied lane draws a bar under the cue in its lane colour, either
                        ' across the whole cue or up to the effect's end if that comes sooner.
                        ' Empty lanes still advance effectDrawPoint, so lanes keep fixed rows.
                        For i As Integer = 0 To effectTracking.Count - 1
                            If Not effectTracking(i) = Guid.Empty Then
                                Dim effectColor As Color = uiElements.ColorFromInt(i, 8, 0.75)
                                For j As Integer = 0 To currentEffects.Count - 1
                                    If currentEffects(j).id = effectTracking(i) Then
                                        If currentEffects.Item(j).start + currentEffects.Item(j).length > c.getStartTime(False) + c.getLength Then
                                            gr.FillRectangle(New SolidBrush(Color.FromArgb(200, effectColor)), New Rectangle(cueRect.X, effectDrawPoint, cueRect.Width, effectHeight))
                                        Else
                                            gr.FillRectangle(New SolidBrush(Color.FromArgb(200, effectColor)), New Rectangle(cueRect.X, effectDrawPoint, timeToPixel(currentEffects.Item(j).start + currentEffects.Item(j).length) - cueRect.X, effectHeight))
                                        End If
                                        Exit For
                                    End If
                                Next
                                For j As Integer = 0 To currentEffects.Count - 1
                                    If currentEffects.Item(j).id = effectTracking(i) Then
                                        ' The item is copied out, changed and stored back, the
                                        ' pattern a value type in a list needs; the lane colour
                                        ' then travels with lastEffects.
                                        Dim a As EffectData = currentEffects(j)
                                        a.effectColor = effectColor
                                        currentEffects(j) = a
                                        Exit For
                                    End If
                                Next
                            End If
                            effectDrawPoint += effectHeight
                        Next
                    End If


                    'draw text
                    Dim textClip As New StringFormat
                    textClip.FormatFlags = StringFormatFlags.NoWrap
                    ' The name is shown on cues wider than 10 px. Fade times, or the length for
                    ' parent cues, are only shown above 80 px.
                    If cueRect.Width > 10 Then
                        gr.DrawString(c.getName, New Font("Arial", 10), uiElements.LightText, New Rectangle(cueRect.X + cueFadeHandle, cueRect.Y, cueRect.Width - cueFadeHandle, 14))
                    End If

                    If cueRect.Width > 80 Then
                        If c.getChildCount = 0 Then

                            textClip.Alignment = StringAlignment.Near
                            gr.DrawString(secondsToMS(Math.Round(c.getFadeIn, 1)), New Font("Arial", 7), uiElements.LightText, New Rectangle(cueRect.X + cueFadeHandle, cueRect.Bottom - 14, cueRect.Width - cueFadeHandle * 2, 14), textClip)
                            textClip.Alignment = StringAlignment.Far
                            gr.DrawString(secondsToMS(Math.Round(c.getFadeOut, 1)), New Font("Arial", 7), uiElements.LightText, New Rectangle(cueRect.X + cueFadeHandle, cueRect.Bottom - 14, cueRect.Width - cueFadeHandle * 2, 14), textClip)
                        Else
                            textClip.Alignment = StringAlignment.Near
                            gr.DrawString(secondsToMS(Math.Round(c.getLength, 1)), New Font("Arial", 7), uiElements.LightText, New Rectangle(cueRect.X + cueFadeHandle, cueRect.Bottom - 14, cueRect.Width - cueFadeHandle * 2, 14), textClip)
                        End If
                    End If


                    ' Selected cues get the select outline. Others get a brighter outline while
                    ' the playback line crosses them.
                    If isSelected Then
                        gr.DrawRectangle(New Pen(uiElements.ControlSelect, 1), cueRect)

                    Else
                        If cueRect.Contains(New Point(timeCursor - 1, cueRect.Y + 1)) Then
                            gr.DrawRectangle(New Pen(uiElements.ControlNormal, 1), cueRect)
                        Else
                            gr.DrawRectangle(New Pen(uiElements.ContentDark, 1), cueRect)
                        End If
                    End If

                    ' The snap target edge gets a thick orange line with a dashed light overlay, 5
                    ' px taller than the cue on each side.
                    If c.getID = Snap.snapID Then
                        Dim snapPen As New Pen(Brushes.Orange, 4)
                        Dim snapPen2 As New Pen(Brushes.LightYellow, 2)
                        snapPen2.DashStyle = Drawing2D.DashStyle.Dash
                        If Snap.snapPos = snapPoint.snapStart Then
                            gr.DrawLine(snapPen, cueRect.X + 2, cueRect.Y - 5, cueRect.X + 2, cueRect.Bottom + 5)
                            gr.DrawLine(snapPen2, cueRect.X + 2, cueRect.Y - 5, cueRect.X + 2, cueRect.Bottom + 5)
                        Else
                            gr.DrawLine(snapPen, cueRect.Right - 2, cueRect.Y - 5, cueRect.Right - 2, cueRect.Bottom + 5)
                            gr.DrawLine(snapPen2, cueRect.Right - 2, cueRect.Y - 5, cueRect.Right - 2, cueRect.Bottom + 5)
                        End If
                    End If

                    ' Raising level before the recursion below places this cue's children on the
                    ' next row.
                    level += 1
                End If
            End If

            ' This cue's snapshot becomes the reference for the next cue visited, whichever branch
            ' it is in.
            lastEffects.Clear()
            For i As Integer = 0 To currentEffects.Count - 1
                lastEffects.Add(currentEffects.Item(i))
            Next

            ' Keeps the largest right edge drawn so far in the panel-wide endTime field.
            If cueRect.Right > endTime Then
                endTime = cueRect.Right
            End If

            For i As Integer = 0 To c.getChildCount - 1
                If parentSelected Then
                    DrawCues(gr, drawY, c.getChild(i), level, parentSelected)
                Else
                    DrawCues(gr, drawY, c.getChild(i), level, isSelected)
                End If
            Next
        End If
        'draw effect progress indicator

        For i As Integer = 0 To drawEffectTracking.Count - 1
            ' End marks are only painted when their corner lies inside the control's Bounds
            ' rectangle.
            If Bounds.Contains(drawEffectTracking(i).Location) Then
                gr.FillRectangle(Brushes.White, drawEffectTracking(i))
            End If
        Next


    End Sub

    Public Sub drawMarkers(g As Graphics)
        Dim stringformat As New StringFormat
        Dim mouseLocation As Point = PointToClient(Cursor.Position)
        ' The containers are rebuilt whenever their count no longer matches the show's markers,
        ' which also keeps selectAll's index pairing valid.
        If markerContainers.Count <> showManager.markers.Count Then
            buildMarkers()
        End If

        ' A time-sorted copy is used so that each label can be clipped at the next marker to its
        ' right, without reordering markerContainers.
        Dim sortingList As New List(Of markerContainer)
        For i As Integer = 0 To markerContainers.Count - 1
            sortingList.Add(markerContainers(i))
        Next
        sortingList.Sort(Function(ByVal elementA As markerContainer, ByVal elementB As markerContainer) elementA.marker.getTime.CompareTo(elementB.marker.getTime))


        For i As Integer = 0 To sortingList.Count - 1
            Dim a As markerContainer = sortingList(i)
            If a.bounds.Contains(mouseLocation) Then
                setToolTip("Command Marker, double click for settings, or drag to position.", mouseLocation, False)
            End If
            a.marker.DrawUpdate()
            Dim time As Double = a.marker.getTime
            Dim drawPos As Double = time * timeSpacing + TrackLabelWidth - timeOffset * timeSpacing
            ' Visible markers get a full-height line, a numbered box at their time and a label.
            ' The box position is written back to bounds so that the mouse handlers test against
            ' where it was drawn.
            If time > timeOffset - 1 And time < timeOffset + Me.Width / timeSpacing Then
                g.DrawLine(New Pen(uiElements.HoldNormal), New Point(drawPos, 0), New Point(drawPos, Me.Height))
                Dim drawMarker As New Rectangle(drawPos, a.bounds.Y, a.bounds.Width, a.bounds.Height)
                a.bounds = drawMarker
                g.FillRectangle(uiElements.HoldNormal, drawMarker)
                stringformat.Alignment = StringAlignment.Center
                stringformat.LineAlignment = StringAlignment.Center
                If a.selected Then
                    g.DrawString((a.index + 1).ToString, New Font("Arial", 8), uiElements.LightText, drawMarker, stringformat)
                Else
                    g.DrawString((a.index + 1).ToString, New Font("Arial", 8), uiElements.DarkText, drawMarker, stringformat)
                End If

                Dim labelWidth As Double
                ' A label reaches as far as the next marker in time; the last marker gets 1000 px.
                If sortingList.Count > i + 1 Then
                    labelWidth = sortingList(i + 1).marker.getTime * timeSpacing + TrackLabelWidth - timeOffset * timeSpacing - drawPos
                Else
                    labelWidth = 1000
                End If

                Dim drawLabel As New Rectangle(drawMarker.Right, 0, labelWidth, drawMarker.Height)
                stringformat.Alignment = StringAlignment.Near
                g.DrawString(a.marker.getLabel, New Font("Arial", 8), uiElements.LightText, drawLabel, stringformat)
            End If
            a = Nothing
        Next
    End Sub

    Private Function getLevel(c As Cue) As Integer
        ' Counts ancestors minus one: a direct child of the root gets 0 and the root gets −1,
        ' which matches the row DrawCues gives it.
        Dim level As Integer = -1
        Dim lastCue As Cue = c
        Do
            lastCue = lastCue.getParent
            If IsNothing(lastCue) Then
                Return level
            End If
            level += 1
        Loop
    End Function

    Private Sub drawAudio(gr As Graphics, startY As Integer)

        Dim MouseLocation As Point = PointToClient(Cursor.Position)
        For Each a As AudioProvider In showManager.audioTracks
            ' Block x uses the same mapping as timeToPixel, with height AudioTrackHeight.
            Dim audioRect As New Rectangle((a.getIn - timeOffset) * timeSpacing + TrackLabelWidth, startY, Math.Round(a.getLength * timeSpacing), AudioTrackHeight)
            gr.FillRectangle(uiElements.ContentLight, audioRect)

            Dim viewportAudio As Rectangle = audioRect

            Dim audioEndX As Integer = timeToPixel(a.getLength + a.getIn)
            Dim audioStartX As Integer = timeToPixel(a.getIn)

            ' The waveform is limited to the visible part: a block from x 100 to 900 in an 800 px
            ' control gives a viewport from 170 to 800, 630 px wide.
            If audioStartX > TrackLabelWidth Then
                viewportAudio.X = audioStartX
            Else
                viewportAudio.X = TrackLabelWidth
            End If
            If audioEndX < Me.Width Then
                viewportAudio.Width = audioEndX - viewportAudio.X
            Else
                viewportAudio.Width = Me.Width - viewportAudio.X

            End If

            ' The waveform is requested at the viewport's pixel size for just the visible time
            ' range, so its detail follows the zoom.
            Dim audioWaveImage As Bitmap = a.getWaveform(viewportAudio.Width, viewportAudio.Height, pixelToTime(viewportAudio.X), pixelToTime(viewportAudio.X + viewportAudio.Width))
            If Not IsNothing(audioWaveImage) Then
                gr.DrawImage(audioWaveImage, viewportAudio)
            End If

            Dim inRect As New Rectangle(audioRect.X, audioRect.Y, cueFadeHandle, audioRect.Height)
            Dim outRect As New Rectangle(audioRect.Right - cueFadeHandle, audioRect.Y, cueFadeHandle, audioRect.Height)

            gr.FillRectangle(uiElements.ContentBright, inRect)
            gr.FillRectangle(uiElements.ContentBright, outRect)

            ' drawAudio runs before DrawCues, so an audio hover sets the cursor and tooltip first
            ' and leaves bCursorSet for the cue pass.
            If inRect.Contains(MouseLocation) Then
                Cursor = New Cursor(My.Resources.CueCursorLeft.Handle)
                bCursorSet = True
                setToolTip("Drag to adjust audio in point.", MouseLocation)
            ElseIf outRect.Contains(MouseLocation) Then
                Cursor = New Cursor(My.Resources.CueCursorRight.Handle)
                bCursorSet = True
                setToolTip("Drag to adjust audio out point.", MouseLocation)
            ElseIf audioRect.Contains(MouseLocation) Then
                Cursor = Cursors.Default
                bCursorSet = True
                setToolTip("Drag to move audio.", MouseLocation)
            End If

            Dim stringformat As New StringFormat
            stringformat.Alignment = StringAlignment.Center
            stringformat.LineAlignment = StringAlignment.Center
            gr.DrawString(a.getName, New Font("Arial", 10), uiElements.LightText, audioRect, stringformat)
            If selectedAudio.Contains(a) Then
                gr.DrawRectangle(New Pen(uiElements.ControlHighlight, 2), audioRect)
            End If
        Next
    End Sub

    Private Function timeToPixel(t As Double) As Integer
        ' Example: t 10, offset 4 at 30 px gives round(6 × 30) + 170 = 350; pixelToTime(350)
        ' returns 10 again.
        Return Math.Round(((t - timeOffset) * timeSpacing) + TrackLabelWidth)
    End Function

    Private Function pixelToTime(p As Integer) As Double
        Return ((p - TrackLabelWidth) / timeSpacing) + timeOffset
    End Function

    Private Sub Timeline_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize
        Me.Invalidate()
    End Sub

    Private Function secondsToHMS(seconds As Double) As String
        If showManager.cues.beatsEnabled Then
            ' Beat mode counts two beats per time unit whatever the BPM. Time 3.5 with 4 beats per
            ' measure is 7 beats, shown as measure 2, beat 4.
            seconds *= 2
            Dim measure As Integer = Floor(seconds / showManager.cues.BeatsPerMeasure) + 1
            Dim beat As Double = RoundDown(seconds Mod showManager.cues.BeatsPerMeasure, 2) + 1
            Return measure.ToString & ":" & beat.ToString
        Else
            ' Otherwise time is scaled by 120 / BPM: unchanged at 120, doubled at 60.
            ' Hours count on past 24. 3725.5 at 120 bpm shows 01:02:05.50.
            seconds *= (120 / showManager.cues.BPM)
            ' A TimeSpan holds 10^7 ticks per second. Only whole seconds go into it, and the
            ' fraction is added back to Seconds before rounding down to two decimals.
            Dim timeSpan As New TimeSpan(10 ^ 7 * Math.Floor(seconds))
            Return CLng(Math.Floor(timeSpan.TotalHours)).ToString("00") & ":" & timeSpan.Minutes.ToString("00") & ":" & RoundDown(timeSpan.Seconds + (seconds - Math.Truncate(seconds)), 2).ToString("00.00")
        End If
    End Function

    Private Function secondsToMS(seconds As Double) As String
        If showManager.cues.beatsEnabled Then
            seconds *= 2
            Dim measure As Integer = Floor(seconds / showManager.cues.BeatsPerMeasure) + 1
            Dim beat As Double = RoundDown(seconds Mod showManager.cues.BeatsPerMeasure, 2) + 1
            Return measure.ToString & ":" & beat.ToString
        Else
            seconds *= (120 / showManager.cues.BPM)
            ' Used for cue fade and length labels. Minutes come from TimeSpan.Minutes, so they
            ' wrap at 60 and hours are not shown.
            Dim timeSpan As New TimeSpan(10 ^ 7 * seconds)
            Dim msString As String = timeSpan.Milliseconds.ToString
            If msString.Length > 0 Then
                msString = msString.Substring(0, 1)
            Else
                msString = "0"
            End If
            Return timeSpan.Minutes.ToString("00") & ":" & timeSpan.Seconds.ToString("00") & "." & msString
        End If
    End Function

#Region "Drag n Drop"
    Private Sub AddEffectsTrackToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles AddEffectsTrackToolStripMenuItem.Click
        If selectedCues.Count > 0 Then
            ' Renames the first selected cue through a text dialog and saves only when the dialog
            ' returns OK.
            Dim NewNameDialog As New TextDialog(selectedCues.Item(0).getName)
            If NewNameDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                selectedCues.Item(0).setName((NewNameDialog.Value))
                saveData("Cue Renamed", FileIO.saveType.cue)
            End If
        End If
    End Sub

    Private Sub Timeline_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        ' Drops are accepted only if every dropped file has one of the listed audio extensions; a
        ' single other file refuses the whole drop.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim sFiles() As String = e.Data.GetData("FileDrop", False)

            Dim allowedTypes As Boolean = True

            For i = 0 To sFiles.Length - 1
                Select Case IO.Path.GetExtension(sFiles(i))
                    Case ".mp3", ".wav", ".wma", ".flac", ".ac3", ".aac", ".m4a"

                    Case Else
                        allowedTypes = False

                End Select
            Next

            If allowedTypes Then
                e.Effect = DragDropEffects.All
            Else
                e.Effect = DragDropEffects.None
            End If

        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub Timeline_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        Dim sFiles() As String = e.Data.GetData("FileDrop", False)
        Dim i As Integer

        ' Drop coordinates are screen points, so they are converted to client coordinates before
        ' being turned into a start time.
        Dim startTime As Double = pixelToTime(PointToClient(New Point(e.X, e.Y)).X)
        For i = 0 To sFiles.Length - 1
            Dim newTrack As New CSCoreAudioProvider(sFiles(i), showManager, startTime)
            ' Files are laid end to end: a drop at 10 with a first file of length 30 puts the
            ' second file at 40.
            startTime = newTrack.getIn + newTrack.getLength
            showManager.audioTracks.Add(newTrack)
        Next

        ' Invalid tracks are disposed and removed while walking backwards, so RemoveAt does not
        ' shift items that have not been checked yet.
        For i = showManager.audioTracks.Count - 1 To 0 Step -1
            If showManager.audioTracks.Item(i).isInvalid Then
                showManager.audioTracks(i).Dispose()
                showManager.audioTracks.RemoveAt(i)
            End If
        Next

        saveData("Audio Added", FileIO.saveType.audio)
    End Sub
#End Region

    Private Sub ZoomMinusButton_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles ZoomMinusButton.MouseUp
        ' The minus button shrinks the scale by 10 percent and recentres halfway toward the
        ' cursor, like the wheel.
        drawScale -= (drawScale) * 0.1

        If drawScale <= 0 Then
            drawScale = 0.1
        Else
            timeSpacing = baseTimeSpacing * drawScale

            Dim desiredTimeOffset As Double = cursorTime - (Me.Width - TrackLabelWidth) / timeSpacing / 2
            Dim timeOffset As Double = Me.timeOffset
            If Not timeOffset = desiredTimeOffset Then
                timeOffset += (desiredTimeOffset - timeOffset) * 0.5
            End If
            Me.timeOffset = timeOffset
            If Me.timeOffset < 0 Then
                Me.timeOffset = 0
            End If

        End If
    End Sub

    Private Sub ZoomPlusButton_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles ZoomPlusButton.MouseUp
        ' The plus button grows the scale by 10 percent and recentres the same way.
        drawScale += (drawScale) * 0.1

        If drawScale <= 0 Then
            drawScale = 0.1
        Else
            timeSpacing = baseTimeSpacing * drawScale

            Dim desiredTimeOffset As Double = cursorTime - (Me.Width - TrackLabelWidth) / timeSpacing / 2
            Dim timeOffset As Double = Me.timeOffset
            If Not timeOffset = desiredTimeOffset Then
                timeOffset += (desiredTimeOffset - timeOffset) * 0.5
            End If
            Me.timeOffset = timeOffset
            If Me.timeOffset < 0 Then
                Me.timeOffset = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drawn marker boxes, kept index for index with showManager.markers by buildMarkers. Each
    ''' holds the bounds last drawn and a selected flag.
    ''' </summary>
    Dim markerContainers As New List(Of markerContainer)
    Public Event TimeChanged(t As Double, scrubbing As Boolean)
    Public Event selectionChanged(cueList As List(Of Cue), audioList As List(Of AudioProvider))
    Public Event cueMoved(c As Cue, forceSave As Boolean, original As Boolean, rebuild As Boolean, skipSave As Boolean)
    Public Event cueDoubleClicked(c As Cue)
    Public Event loadTracking(c As Cue, add As List(Of GroupData), cumulative As Boolean)
    Public Event changeCueType(type As Cue.cueTypes)
End Class
