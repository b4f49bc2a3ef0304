''' <summary>
''' Five things a user does that once ended the console under Mono: each is done as the console does
''' it, and the job gets done.
''' </summary>
Public Class CrashFixTests

    ''' <summary>
    ''' Clicks the middle of the panel's button of that name with the given mouse button.
    ''' </summary>
    Private Shared Sub click(ByVal panel As Container, ByVal name As String, ByVal button As MouseButtons)
        Dim control As ButtonControl = panel.uiControls.OfType(Of ButtonControl).Single(Function(b) b.Name = name)
        Dim e As New MouseEventArgs(button, 1, control.Bounds.X + control.Bounds.Width \ 2, control.Bounds.Y + control.Bounds.Height \ 2, 0)
        control.Control_MouseDown(panel, e)
        control.Control_MouseUp(panel, e)
        control.Control_MouseClick(panel, e)
    End Sub

    <Fact>
    Public Sub AnEffectChosenInTheEffectsMenuIsApplied()
        NewAppData()
        My.Computer.FileSystem.CreateDirectory(App_Data() & "effects\Chases")
        My.Computer.FileSystem.WriteAllText(App_Data() & "effects\Chases\Pulse.effect", "effect.stepSize = 0.1", False)
        Dim console As MainUIForm = StartConsole()
        Try
            Dim keys As New List(Of String)
            Answer(Of effectSelectionDialog)(Sub(d)
                                                 keys.AddRange(d.icons.Images.Keys.Cast(Of String))
                                                 d.tvEffects.SelectedNode = d.tvEffects.Nodes(0).Nodes(0)
                                                 d.OK_Button.PerformClick()
                                             End Sub)
            click(console.panels.OfType(Of EffectsPanel).Single(), "Effects Menu", MouseButtons.Left)
            Assert.Equal({"unlocked.png", "locked.png", "folder.png", "nodes.png", "python.png"}, keys)
            Assert.Equal("Pulse", IO.Path.GetFileNameWithoutExtension(console.showManager.Effects.getAllEffectData().Single().name))
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub ANoteChosenForAMidiInNodeIsTheOneItHears()
        Environment.SetEnvironmentVariable("MIDI_LOOPBACK_PORTS", "1")
        Dim source As New MIDIBindingSource(BindingSource.SourceTypes.Input, "Loopback 1", 0)
        BindingRegistry.bindingSources.Add(source)
        Try
            Dim node As New MidiInNode(New BindingNodeContainer)
            Answer(Of BindingBrowserDialog)(Sub(d)
                                                d.tvBindables.SelectedNode = d.tvBindables.Nodes("Loopback 1").Nodes("Input").Nodes("Channel 0").Nodes("Note 60")
                                                d.OK_Button.PerformClick()
                                            End Sub)
            node.modify(PointF.Empty)
            Assert.Equal("Loopback 1\Input\Channel 0\Note 60", node.SubTitle)
        Finally
            source.Unregister()
            BindingRegistry.bindingSources.Remove(source)
            Environment.SetEnvironmentVariable("MIDI_LOOPBACK_PORTS", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub AudioInputSetUpAgainWhileOn()
        NewAppData(False)
        Dim input As New AudioInput("Line In", True)
        input.reinitialize("Line In", True)
        input.reinitialize("Line In", False)
        Assert.Equal(0, input.audioLevel)
    End Sub

    <Fact>
    Public Sub DeleteFromAPalettesMenuDeletesThatPalette()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            Dim palettes As PalettesPanel = console.panels.OfType(Of PalettesPanel).Single()
            Dim warm As Guid = Guid.NewGuid(), cool As Guid = Guid.NewGuid()
            show.palettes.createPalette("Warm", warm, True, New AttributeList(show.groups.getTypeList))
            show.palettes.createPalette("Cool", cool, True, New AttributeList(show.groups.getTypeList))
            palettes.setState({"Palettes", warm.ToString, cool.ToString}.Select(Function(v, i) New Container.nameValuePair With {.name = If(i = 0, "Group", "Palette"), .value = v}).ToList())
            Choose(CType(GetType(PalettesPanel).GetField("context", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(palettes), ContextMenu), "Delete Palette")
            AnswerWith("Yes")
            click(palettes, "Cool", MouseButtons.Right)
            WaitFor(Function() show.palettes.findPaletteByID(cool) Is Nothing)
            Assert.Equal("Warm", show.palettes.getPaletteName(warm))
            Assert.Equal({"Warm"}, palettes.uiControls.OfType(Of ButtonControl).Select(Function(b) b.Name).Except({"Add Palette", "Add Group"}))
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub AFileThatIsNoShowLeavesTheOpenShowAndItsPath()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Dim notAShow As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName() & ".show")
        IO.File.WriteAllText(notAShow, "not a zip")
        ' A zip that holds no bundle, for Open Bundle.
        Dim notABundle As String = IO.Path.ChangeExtension(notAShow, ".zip.show")
        Using zip As New Ionic.Zip.ZipFile
            zip.AddEntry("notes.txt", "not a bundle")
            zip.Save(notABundle)
        End Using
        Try
            AddDimmer(console.showManager)
            console.files.SetProjectPath(App_Data() & "Project.show")
            For Each pick In {(console.OpenProjectMenuItem, notAShow), (console.OpenBundleMenuItem, notAShow), (console.OpenBundleMenuItem, notABundle)}
                AnswerWith("Open", pick.Item2)
                AnswerWith("OK")
                pick.Item1.PerformClick()
                Assert.Equal(App_Data() & "Project.show", console.files.GetProjectPath())
                Assert.Equal(1, console.showManager.groups.getChildCount())
                Assert.NotEmpty(IO.Directory.GetFiles(App_Data() & "show\cues"))
            Next
        Finally
            CloseConsole(console)
            IO.File.Delete(notAShow)
            IO.File.Delete(notABundle)
        End Try
    End Sub

End Class
