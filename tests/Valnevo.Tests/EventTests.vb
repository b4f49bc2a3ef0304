Imports System.Reflection

''' <summary>
''' The panels' and the model's events as the main window hands them on: each job started from its
''' panel on the console's show in a fresh App_Data, and its result looked for in the show.
''' </summary>
Public Class EventTests

    Private Const members As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance

    Private Shared Function PanelOf(Of T As Container)(console As MainUIForm) As T
        Return console.panels.OfType(Of T)().Single()
    End Function

    ''' <summary>
    ''' Runs the panel's own handler of a button, key or menu item.
    ''' </summary>
    Private Shared Sub Press(target As Object, handler As String, ParamArray args As Object())
        target.GetType().GetMethod(handler, members).Invoke(target, args)
    End Sub

    ''' <summary>
    ''' Raises a panel's event where the panel raises it only under the mouse or after a message box.
    ''' </summary>
    Private Shared Sub Raise(source As Object, name As String, ParamArray args As Object())
        DirectCast(source.GetType().GetField(name & "Event", members).GetValue(source), [Delegate]).DynamicInvoke(args)
    End Sub

    Private Shared Function Field(Of T)(source As Object, name As String) As T
        Return CType(source.GetType().GetField(name, members).GetValue(source), T)
    End Function

    Private Shared Function SavedCues() As String
        Return IO.File.ReadAllText(App_Data() & "show\cues\Cues.xml")
    End Function

    ''' <summary>
    ''' The shipped one-channel dimmer, added to the whole rig by the groups panel as its fixture
    ''' dialog hands it back.
    ''' </summary>
    Private Shared Function AddDimmer(console As MainUIForm, name As String, Optional address As Integer = 0) As Group
        Dim rig As Group = console.showManager.groups
        Dim tree As groupsPanel = PanelOf(Of groupsPanel)(console)
        tree.setSelection(New List(Of Group) From {rig})
        Press(tree, "HandleFixtureDialog", "Generic\Dimmer\Dimmer.prf", New List(Of Output.UniverseAddress) From {New Output.UniverseAddress With {.Universe = 0, .Address = address}}, name, False, False, False, True)
        Return rig.getChild(rig.getChildCount - 1)
    End Function

    Private Shared ReadOnly Property Intensity As Integer
        Get
            Return AttributeRegistry.getIndex("Intensity")
        End Get
    End Property

    <Fact>
    Public Sub TheCueButtonsRecordUpdateAndDeleteCuesAndRunTheTransport()
        NewAppData()
        TimeHandler.time = 0
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            Dim buttons As CueControlsPanel = PanelOf(Of CueControlsPanel)(console)
            Dim dimmer As Group = AddDimmer(console, "Dimmer")
            dimmer.setOverrideValue(Intensity, 40000)
            Press(buttons, "btnAddCue_MouseClick", Nothing, Nothing)
            Dim first As Cue = show.cues.getChild(0)
            Press(buttons, "btnAddCue_MouseClick", Nothing, Nothing)
            Assert.Equal(2, show.cues.getChildCount)
            Assert.Contains("<name>Cue 2</name>", SavedCues())
            Assert.Contains("<attrKeyValue>40000</attrKeyValue>", SavedCues())

            ' Update overwrites the selected cue with the fixture's present value.
            show.selectedCues.Add(first)
            dimmer.setOverrideValue(Intensity, 10000)
            Answer(Of updateCueDialog)(Sub(d)
                                           d.radOverwriteCue.Checked = True
                                           d.OK_Button.PerformClick()
                                       End Sub)
            Press(buttons, "btnUpdateCue_MouseClick", Nothing, Nothing)
            Assert.Contains("<attrKeyValue>10000</attrKeyValue>", SavedCues())
            Assert.DoesNotContain("<attrKeyValue>40000</attrKeyValue>", SavedCues())

            ' Next crossfades to the cue after the first one; Play and Pause start and stop.
            Press(buttons, "btnNext_MouseClick", Nothing, Nothing)
            WaitFor(Function() TimeHandler.time >= first.getLength)
            Press(buttons, "btnPause_MouseClick", Nothing, Nothing)
            Assert.False(show.transport.isPlaying)
            Press(buttons, "btnPlay_MouseClick", Nothing, Nothing)
            Assert.True(show.transport.isPlaying)
            Press(buttons, "btnPause_MouseClick", Nothing, Nothing)
            Assert.False(show.transport.isPlaying)

            ' Delete removes the selected cues, to the last one, from the show and its file.
            show.selectedCues.Add(show.cues.getChild(If(show.cues.getChild(0) Is first, 1, 0)))
            Press(buttons, "btnDelete_MouseClick", Nothing, Nothing)
            Assert.Equal(0, show.cues.getChildCount)
            Assert.DoesNotContain("<name>Cue", SavedCues())
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub TimeChangesMoveTheTransportAndTheTimelinesPlayhead()
        NewAppData()
        TimeHandler.time = 0
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            Dim timeline As TimelinePanel = PanelOf(Of TimelinePanel)(console)
            show.cueManager.addCue("Cue 1", 0, show.cues)

            ' A go-to-time marker seeks through the timeline, whose playhead follows the transport.
            Dim marker As New GotoTimeMarker(4.5, show)
            marker.setState(New List(Of Container.nameValuePair) From {New Container.nameValuePair With {.name = "gotoTime", .value = "3"}})
            show.markers.Add(marker)
            timeline.buildMarkers()
            marker.Process()
            Assert.Equal(3, TimeHandler.time, 3)
            Assert.Equal(3, Field(Of Double)(timeline, "cursorTime"), 3)

            Press(timeline, "Timeline_KeyUp", timeline, New KeyEventArgs(Keys.Home))
            Assert.Equal(0, TimeHandler.time, 3)
            ' A script, then a scrub in the cue editor.
            show.api.setTime(4)
            Assert.Equal(4, TimeHandler.time, 3)
            Raise(PanelOf(Of CueEditorPanel)(console), "TimeChanged", 2.0, True)
            Assert.Equal(2, TimeHandler.time, 3)
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub CuesSelectedAndEditedOnTheTimelineAndInTheEditorAreSaved()
        NewAppData()
        TimeHandler.time = 0
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            Dim timeline As TimelinePanel = PanelOf(Of TimelinePanel)(console)
            Dim editor As CueEditorPanel = PanelOf(Of CueEditorPanel)(console)
            Dim dimmer As Group = AddDimmer(console, "Dimmer")
            dimmer.setOverrideValue(Intensity, 40000)
            Dim c As Cue = show.cueManager.addCue("Cue 1", 0, show.cues)
            Assert.Equal(0, dimmer.getOutputValue(Intensity))

            ' Ctrl+A selects the cue and opens it in the editor; pressed again, it selects it once.
            Press(timeline, "Timeline_KeyUp", timeline, New KeyEventArgs(Keys.A Or Keys.Control))
            Press(timeline, "Timeline_KeyUp", timeline, New KeyEventArgs(Keys.A Or Keys.Control))
            Assert.Equal({c}, show.selectedCues)
            Assert.Same(c, Field(Of Cue)(editor, "selectedCue"))

            ' F makes the hold cue a follow cue, as new cues will be, and saves it.
            Press(timeline, "Timeline_KeyUp", timeline, New KeyEventArgs(Keys.F))
            Assert.Equal(Cue.cueTypes.Follow, show.cueManager.lastCueType)
            Assert.Contains("<cueType>1</cueType>", SavedCues())

            ' Load Tracking puts the cue's values back on the fixture.
            Press(timeline, "loadCueTracking", Nothing, EventArgs.Empty)
            Assert.Equal(40000, dimmer.getOutputValue(Intensity))

            ' A value dragged in the editor is saved once, on release.
            Dim undos As Integer = show.files.getUndoList().Count
            c.setTrackingValue(dimmer.getID, Intensity, 20000)
            GetType(CueEditorPanel).GetField("cueChanged", members).SetValue(editor, True)
            Press(editor, "cueViewer_MouseUp", editor, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
            Assert.Contains("<attrKeyValue>20000</attrKeyValue>", SavedCues())
            Assert.Equal(undos + 1, show.files.getUndoList().Count)
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub CuelistsAddedAndSelectedInTheListChangeWhatThePanelsShow()
        NewAppData()
        TimeHandler.time = 0
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            Dim timeline As TimelinePanel = PanelOf(Of TimelinePanel)(console)
            Dim list As ShowListPanel = PanelOf(Of ShowListPanel)(console)
            timeline.addMarker(New PauseMarker(0, show))

            ' Added through the list's button, the new cuelist is the one shown, without the first
            ' one's marker.
            Answer(Of textDialog)(Sub(d)
                                      d.TextBox1.Text = "Second"
                                      d.OK_Button.PerformClick()
                                  End Sub)
            Press(list, "btnAddCuelist_MouseClick", Nothing, Nothing)
            Assert.Equal("Second.xml", show.cues.path)
            Assert.Equal(2, Field(Of IList)(list, "listItems").Count)
            Assert.Empty(Field(Of IList)(timeline, "markerContainers"))

            Press(list, "SelectedShow_ValueChanged", Nothing, 0.0)
            Assert.Equal("Cues.xml", show.cues.path)
            Assert.Equal(1, Field(Of IList)(timeline, "markerContainers").Count)
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub ASelectionMadeAnywhereIsTheShowsAndEveryPanelsSelection()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            Dim first As Group = AddDimmer(console, "Dimmer 1", 0)
            Dim second As Group = AddDimmer(console, "Dimmer 2", 1)
            Dim tree As groupsPanel = PanelOf(Of groupsPanel)(console)
            Dim lit As Func(Of Boolean()) = Function() Field(Of Boolean())(PanelOf(Of DMXViewPanel)(console), "channelSelect")

            ' Picked in the groups panel: the programmer panels hold the show's own list.
            tree.setSelection(New List(Of Group) From {first})
            Assert.Equal({first}, show.selectedGroups)
            Assert.Same(show.selectedGroups, Field(Of List(Of Group))(PanelOf(Of ColorPickerPanel)(console), "selectedGroups"))
            Assert.Equal({True, False}, lit().Take(2))

            ' The next group, as a binding steps to it; then one added by a script.
            show.groupManager.selectNextGroup(first)
            Assert.Equal({second}, show.selectedGroups)
            show.selectedGroups.Add(first)
            show.changeGroupSelection()
            Assert.Equal({second.getID, first.getID}, Field(Of List(Of Guid))(tree, "selected"))
            Assert.Equal({True, True}, lit().Take(2))
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub TheGroupsPanelsButtonsActOnTheSelectedGroups()
        NewAppData()
        TimeHandler.time = 0
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            Dim tree As groupsPanel = PanelOf(Of groupsPanel)(console)
            Dim dimmer As Group = AddDimmer(console, "Dimmer")
            Dim other As Group = AddDimmer(console, "Other", 1)
            Dim c As Cue = show.cueManager.addCue("Cue 1", 0, show.cues)
            tree.setSelection(New List(Of Group) From {dimmer})
            Dim ids As New List(Of Guid) From {dimmer.getID}

            Raise(tree, "ButtonPress", groupsPanel.ButtonType.Hold, ids)
            Assert.True(dimmer.isHold)
            Assert.False(other.isHold)

            dimmer.setOverrideValue(Intensity, 40000)
            other.setOverrideValue(Intensity, 40000)
            Raise(tree, "releaseGroups")
            Assert.Equal(0, dimmer.getOutputValue(Intensity))
            Assert.Equal(40000, other.getOutputValue(Intensity))

            ' A fixture added rebuilds the cues.
            Press(tree, "finishedAdding")
            WaitFor(Function() Not c.rebuilding)

            Raise(tree, "ButtonPress", groupsPanel.ButtonType.Delete, ids)
            Assert.Null(show.groups.findByID(dimmer.getID))
            Assert.Empty(show.selectedGroups)
            Assert.DoesNotContain(dimmer.getID.ToString, IO.File.ReadAllText(App_Data() & "show\groups.xml"))
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub TheProgrammerPanelsSetAndReleaseAnAttributeOfTheSelection()
        NewAppData()
        TimeHandler.time = 0
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            Dim buttons As CueControlsPanel = PanelOf(Of CueControlsPanel)(console)
            Dim faders As SecondaryAttributesPanel = PanelOf(Of SecondaryAttributesPanel)(console)
            Dim dimmer As Group = AddDimmer(console, "Dimmer")
            PanelOf(Of groupsPanel)(console).setSelection(New List(Of Group) From {dimmer})

            ' With no fade time the value arrives with the output loop's next pass, and goes out.
            Press(buttons, "txtFadeTime_TextChanged", Nothing, "0")
            Raise(faders, "secondaryAttributeChanged", Intensity, 40000)
            WaitFor(Function() show.outputData.getDMX(0)(0) = 40000 \ 256)

            ' With crossfading toggled off it is set at once.
            Press(buttons, "btnCrossfade_toggled", Nothing, EventArgs.Empty)
            Raise(faders, "secondaryAttributeChanged", Intensity, 20000)
            Assert.Equal(20000, dimmer.getOutputValue(Intensity))

            Raise(faders, "releaseAttribute", Intensity)
            Assert.Equal(0, dimmer.getOutputValue(Intensity))
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub AnUpdatedPaletteUpdatesTheCuesThatUseIt()
        NewAppData()
        TimeHandler.time = 0
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            Dim palettes As PalettesPanel = PanelOf(Of PalettesPanel)(console)
            Dim dimmer As Group = AddDimmer(console, "Dimmer")
            ' A palette of the dimmer at 40000, recalled and recorded in a cue.
            dimmer.setOverrideValue(Intensity, 40000)
            Dim id As Guid = Guid.NewGuid
            Dim tracked As New AttributeList(show.groups.getTypeList)
            tracked.getAttribute(Intensity).track = True
            show.palettes.createPalette("Level", id, True, tracked)
            show.groupManager.crossfadeEnabled = False
            show.palettes.recallPalette(id, New List(Of Group) From {dimmer})
            Dim c As Cue = show.cueManager.addCue("Cue 1", 0, show.cues)

            ' Updated from the palette panel's menu with the fixture at 10000.
            dimmer.setOverrideValue(Intensity, 10000)
            GetType(PalettesPanel).GetField("contextPalette", members).SetValue(palettes, id)
            Answer(Of attributeDialog)(Sub(d) d.OK_Button.PerformClick())
            palettes.updateEntirePalette(Nothing, EventArgs.Empty)
            Dim recorded As GroupData = c.getTrackingData().Single(Function(g) g.groupID = dimmer.getID)
            Assert.Equal(10000, recorded.attributes.getAttribute(Intensity).value)
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub APinnedEffectRunsOnTheSelection()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            Dim effects As EffectsPanel = PanelOf(Of EffectsPanel)(console)
            Dim dimmer As Group = AddDimmer(console, "Dimmer")
            PanelOf(Of groupsPanel)(console).setSelection(New List(Of Group) From {dimmer})
            IO.File.WriteAllText(App_Data() & "effects\Level.effect", String.Join(vbLf,
                "def initialize():",
                "    attributes.addAttribute('Intensity', 0)",
                "    effect.stepSize = 1",
                "def processEffect():",
                "    attributes.getAttributeByIndex(0).value = 25600") & vbLf)
            effects.setState(New List(Of Container.nameValuePair) From {New Container.nameValuePair With {.name = "PinnedEffect", .value = "Level.effect"}})

            Press(effects, "buttonStack_ButtonClicked", Field(Of IList)(effects, "PinnedEffectList")(0), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
            Dim running As EffectData = show.Effects.getAllEffectData().Single()
            Assert.True(show.Effects.getEffectEnabled(running.id))
            WaitFor(Function() show.outputData.getDMX(0)(0) = 100)
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub SelectByProfileGoesPastAGroupWithoutAProfile()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Try
            Dim first As Group = AddDimmer(console, "Dimmer 1", 0)
            Dim second As Group = AddDimmer(console, "Dimmer 2", 1)
            console.showManager.groups.addChild("Empty")
            Dim tree As groupsPanel = PanelOf(Of groupsPanel)(console)
            tree.setSelection(New List(Of Group) From {first})

            ' Select By > Profile.
            Field(Of ContextMenu)(tree, "contextSelect").MenuItems(4).MenuItems(2).PerformClick()
            Assert.Contains(second.getID, Field(Of List(Of Guid))(tree, "selected"))
        Finally
            CloseConsole(console)
        End Try
    End Sub

End Class
