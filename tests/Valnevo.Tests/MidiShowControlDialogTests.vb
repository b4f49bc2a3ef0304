Imports System.Xml.Linq

''' <summary>
''' A MIDI Show Control marker's message, edited through its dialog, is saved in the cue file and
''' read back from it.
''' </summary>
Public Class MidiShowControlDialogTests

    <Fact>
    Public Sub EditedMessageIsSavedInTheCueFileAndLoadedBack()
        NewAppData()
        Dim show As ShowData = NewShow()
        Dim files As FileIO = show.files
        Dim cues As String = Common.App_Data() & "show\cues\"
        show.cues.path = "msc.xml"
        Dim marker As New MidiShowControlMarker(2, show)
        show.markers.Add(marker)

        ' The marker opens the dialog modally: a timer on this thread fills it in and presses OK.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim dialog As MidiShowControlDialog = Application.OpenForms.OfType(Of MidiShowControlDialog).FirstOrDefault()
                                   If dialog Is Nothing Then Return
                                   timer.Stop()
                                   dialog.txtLabel.Text = "House"
                                   dialog.btnAdd.PerformClick()
                                   dialog.numDevice.Value = 5
                                   dialog.cmbCommand.SelectedIndex = 2
                                   dialog.txtCueNumber.Text = "12"
                                   dialog.txtCueList.Text = "3"
                                   dialog.OK_Button.PerformClick()
                               End Sub
        timer.Start()
        marker.Initialize()
        files.saveCues("Marker Edited")

        Dim saved As String = IO.File.ReadAllText(cues & "msc.xml")
        Dim values = XDocument.Parse(saved).Descendants("markerVariable").ToDictionary(Function(v) v.Element("markerVarName").Value, Function(v) v.Element("markerVarValue").Value)
        Assert.Equal("House", values("msc_label"))
        Assert.Equal("1", values("command_count"))
        Assert.Equal("5", values("device_cmd0"))
        Assert.Equal(CInt(MidiShowControl.MSC.Command_Formats.Lighting).ToString, values("format_cmd0"))
        Assert.Equal(CInt(MidiShowControl.MSC.Command_Types.cmd_Stop).ToString, values("type_cmd0"))
        Assert.Equal("12", values("param1_cmd0"))
        Assert.Equal("3", values("param2_cmd0"))
        Assert.Equal("", values("param3_cmd0"))

        ' Loaded back, the new marker holds the same message: saving it again writes the same file.
        files.LoadCues("msc.xml")
        Assert.NotSame(marker, show.markers.Single())
        Assert.Equal("MSC: House", show.markers.Single().getLabel())
        files.saveCues("Reloaded")
        Assert.Equal(saved, IO.File.ReadAllText(cues & "msc.xml"))
    End Sub

End Class
