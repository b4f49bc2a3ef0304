''' <summary>
''' The show files' round trip through FileIO: groups, cues and palettes saved and loaded back.
''' </summary>
Public Class ShowFilesTests

    <Fact>
    Public Sub GroupsCuesAndPalettesComeBackFromTheirFiles()
        NewAppData()
        Dim show As ShowData = NewShow()
        Dim intensity As Integer = AttributeRegistry.getIndex("Intensity")
        ' A dimmer patched at channel 5, as the groups panel patches one, set to 30000.
        Dim dimmer As Group = AddDimmer(show, 4, "Dimmer 1")
        dimmer.setOverrideValue(intensity, 30000)
        ' A palette of the intensity, then a cue recorded (which clears the programmer).
        Dim only As New AttributeList(New List(Of Integer) From {intensity})
        only.getAttribute(intensity).track = True
        Dim paletteID As Guid = Guid.NewGuid()
        show.palettes.createPalette("Half", paletteID, True, only)
        show.cueManager.addCue("Cue 1", 0, show.cues)
        show.files.save(True, True, True, True, False, "Saved")

        Dim reopened As ShowData = NewShow()
        Dim loaded As Group = reopened.groups.findByID(dimmer.getID())
        Assert.Equal("Dimmer 1", loaded.getName())
        Assert.Equal("profiles\Generic\Dimmer\Dimmer.prf", loaded.getProfile().getPath())
        Assert.Equal(4, loaded.getProfile().getAddress())
        Dim cue As Cue = reopened.cues.getChild(0)
        Assert.Equal("Cue 1", cue.getName())
        Dim tracked As GroupData = cue.getTrackingData().Single(Function(d) d.groupID = dimmer.getID())
        Assert.Equal(30000, tracked.attributes.getAttribute(intensity).getValueAtTime(0))
        Dim item As paletteItem = reopened.palettes.getPalette(paletteID).paletteItems.Single()
        Assert.Equal("Half", reopened.palettes.getPaletteName(paletteID))
        Assert.Equal({dimmer.getID().ToString, "30000"}, {item.GroupID.ToString, item.value.ToString})
    End Sub

    <Fact>
    Public Sub AMarkerLabelWithAmpersandAndAngleBracketComesBack()
        NewAppData()
        Dim show As ShowData = NewShow()
        show.cues.path = "labels.xml"
        Dim marker As New LabelMarker(2, show)
        marker.setState(New List(Of Container.nameValuePair) From {New Container.nameValuePair With {.name = "label", .value = "Act 1 & <Intro>"}})
        show.markers.Add(marker)
        show.files.saveCues("Label")

        show.files.LoadCues("labels.xml")
        Assert.NotSame(marker, show.markers.Single())
        Assert.Equal("Act 1 & <Intro>", show.markers.Single().getLabel())
    End Sub

End Class
