''' <summary>
''' The main window's menu, each item clicked on the running console with its dialogs answered as a
''' user answers them.
''' </summary>
Public Class MenuTests

    Private Const dimmer As String = "profiles\Generic\Dimmer\Dimmer.prf"

    ''' <summary>
    ''' A file in a new folder outside App_Data, as a user picks it in a file dialog.
    ''' </summary>
    Private Shared Function pickedFile(ByVal name As String) As String
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(folder)
        Return IO.Path.Combine(folder, name)
    End Function

    Private Shared Function groupNames(ByVal show As ShowData) As List(Of String)
        Return Enumerable.Range(0, show.groups.getChildCount()).Select(Function(i) show.groups.getChild(i).getName()).ToList()
    End Function

    Private Shared Function cueNames(ByVal show As ShowData) As List(Of String)
        Return Enumerable.Range(0, show.cues.getChildCount()).Select(Function(i) show.cues.getChild(i).getName()).ToList()
    End Function

    ''' <summary>
    ''' Opens a menu as a click on it does and returns its item with the given text.
    ''' </summary>
    Private Shared Function menuItem(ByVal menu As ToolStripMenuItem, ByVal text As String) As ToolStripMenuItem
        menu.ShowDropDown()
        Dim item As ToolStripMenuItem = menu.DropDownItems.OfType(Of ToolStripMenuItem).Single(Function(i) i.Text = text)
        menu.HideDropDown()
        Return item
    End Function

    <Fact>
    Public Sub ProjectSavedThenOpenedAfterANewShowBringsTheShowBack()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Dim project As String = pickedFile("Project.show")
        Try
            Dim show As ShowData = console.showManager
            AddDimmer(console.showManager)
            console.files.saveGroups("Fixture Added")
            ' A palette with its button in the palette panel.
            Dim palettes As PalettesPanel = console.panels.OfType(Of PalettesPanel).Single()
            Dim warm As Guid = Guid.NewGuid()
            show.palettes.createPalette("Warm", warm, True, New AttributeList(show.groups.getTypeList))
            palettes.setState(New List(Of Container.nameValuePair) From {New Container.nameValuePair With {.name = "Group", .value = "Palettes"}, New Container.nameValuePair With {.name = "Palette", .value = warm.ToString}})
            console.files.save(False, False, False, True, True, "Palette Created")
            ' A cue holding the dimmer's level.
            Dim intensity As Integer = AttributeRegistry.getIndex("Intensity")
            Dim fixture As Guid = show.groups.getChild(0).getID()
            show.groups.getChild(0).setOverrideValue(intensity, 30000)
            show.cueManager.addCue("Cue 1", 0, show.cues)

            AnswerWith("Save", project)
            console.SaveProjectAsMenuItem.PerformClick()
            Assert.True(IO.File.Exists(project))
            ' Saved over, the earlier copy stays beside it.
            AnswerWith("Save", project)
            AnswerWith("OK")
            console.SaveProjectAsMenuItem.PerformClick()
            Assert.True(IO.File.Exists(project & "1"))

            AnswerWith("Yes")
            console.NewShowMenuItem.PerformClick()
            Assert.Empty(groupNames(show))
            Assert.DoesNotContain(palettes.getState(), Function(v) v.name = "Palette")

            AnswerWith("Open", project)
            console.OpenProjectMenuItem.PerformClick()
            Assert.Equal({"Dimmer"}, groupNames(show))
            Assert.Equal(30000, show.cues.getChild(0).getTrackingData().Single(Function(d) d.groupID = fixture).attributes.getAttribute(intensity).getValueAtTime(0))
            Assert.Equal("Warm", show.palettes.getPaletteName(warm))
            Assert.Contains(palettes.getState(), Function(v) v.value = warm.ToString)
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub BundleCarriesTheProfilesItsShowUses()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Dim project As String = pickedFile("Project.show")
        Dim bundle As String = pickedFile("Bundle.show")
        Try
            AddDimmer(console.showManager)
            console.files.saveGroups("Fixture Added")
            AnswerWith("Save", project)
            console.SaveProjectAsMenuItem.PerformClick()
            AnswerWith("Save", bundle)
            console.BundleShowMenuItem.PerformClick()
            Assert.True(IO.File.Exists(project))
            Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(bundle)
                Assert.Contains("bundle/profiles/Generic/Dimmer/Dimmer.prf", zip.EntryFileNames)
            End Using

            IO.File.Delete(App_Data() & dimmer)
            AnswerWith("Open", bundle)
            console.OpenBundleMenuItem.PerformClick()
            Assert.True(IO.File.Exists(App_Data() & dimmer))
            Assert.False(IO.Directory.Exists(App_Data() & "show\bundle"))
            Assert.Equal("Dimmer", console.showManager.groups.getChild(0).getProfile().Name)
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub CuelistExportedAsItIsSaved()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Dim exported As String = pickedFile("Exported.xml")
        Try
            console.showManager.cueManager.addCue("Exported", 2, console.showManager.cues)
            AnswerWith("Save", exported)
            console.ExportCuelistMenuItem.PerformClick()
            Assert.Contains("<name>Exported</name>", IO.File.ReadAllText(exported))
            Assert.Equal(IO.File.ReadAllText(App_Data() & "show\cues\Cues.xml"), IO.File.ReadAllText(exported))
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub ChannelListWrittenAsPDF()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Dim pdf As String = pickedFile("Channels.pdf")
        Try
            AddDimmer(console.showManager)
            console.files.saveGroups("Fixture Added")
            ' No viewer opens it here.
            AnswerWith("Save", pdf)
            console.ExportPDFMenuItem.PerformClick()
            Assert.StartsWith("%PDF", IO.File.ReadAllText(pdf))
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub UndoRestoresTheEarlierCuelistAndRedoTheLater()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            show.cueManager.addCue("First", 2, show.cues)
            show.cueManager.addCue("Second", 8, show.cues)
            console.UndoMenuItem.PerformClick()
            Assert.Contains("First", cueNames(show))
            Assert.DoesNotContain("Second", cueNames(show))

            console.RedoMenuItem.PerformClick()
            Assert.Contains("Second", cueNames(show))

            ' The list's second entry is one step back.
            console.UndoListMenuItem.ShowDropDown()
            Assert.Equal({"Cue Added", "Cue Added"}, console.UndoListMenuItem.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text))
            console.UndoListMenuItem.DropDownItems(1).PerformClick()
            Assert.Equal({"First"}, cueNames(show))
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub SettingsFromTheDialogAreSavedAndTheOutputsSetUpAgain()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            console.enableBindingMap("Faders", True)
            Answer(Of settingsDialog)(Sub(d)
                                          d.numCueLength.Value = 7
                                          d.btnAdd.PerformClick()
                                          d.OK_Button.PerformClick()
                                      End Sub)
            console.SettingsMenu.PerformClick()
            Assert.Equal(7, show.settings.CueLength)
            Assert.Equal(2, show.outputData.getUniverseCount())
            Dim saved As String = IO.File.ReadAllText(App_Data() & "show\settings.xml")
            Assert.Contains("<cueLength>" & Environment.NewLine & "7" & Environment.NewLine, saved)
            Assert.Equal(2, saved.Split({"<universeData>"}, StringSplitOptions.None).Length - 1)
            ' What the dialog left alone, or has no control for, stays as it was.
            Assert.False(show.settings.midiTimeCodeOutEnabled)
            Assert.Contains("Faders", show.settings.enabledBindingMaps)
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub NewBindingMapIsSavedFromItsEditorThenEnabledAndLoaded()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Try
            Answer(Of textDialog)(Sub(d)
                                      d.TextBox1.Text = "Faders"
                                      d.OK_Button.PerformClick()
                                  End Sub)
            console.NewBindingMapMenuItem.PerformClick()
            Dim editor As BindingNodesForm = Application.OpenForms.OfType(Of BindingNodesForm).Single()
            ' The editor has the window to itself until it closes.
            Assert.False(console.Enabled)
            AnswerWith("Yes")
            editor.Close()
            Assert.True(console.Enabled)
            Assert.True(IO.File.Exists(App_Data() & "Bindings\Faders.xml"))

            menuItem(menuItem(console.BindingsMenu, "Faders"), "Enabled").PerformClick()
            Assert.Contains("<EnabledBindingMap>Faders</EnabledBindingMap>", IO.File.ReadAllText(App_Data() & "show\settings.xml"))
            Assert.Equal("Bindings\Faders.xml", console.showManager.bindingContainers.Single().FileName)
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub AddonEnabledFromTheMenuRunsItsScriptAndIsKeptInItsSettings()
        NewAppData()
        IO.Directory.CreateDirectory(App_Data() & "addons\MenuTests")
        IO.File.WriteAllText(App_Data() & "addons\MenuTests\base.py", "def onExecute():" & vbLf & "    api.setBPM(150)" & vbLf)
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            Dim addon As Addon = show.api.addons.Single(Function(a) a.addonName = "MenuTests")
            Assert.False(menuItem(menuItem(console.AddonsMenu, "MenuTests"), "Execute").Enabled)

            menuItem(menuItem(console.AddonsMenu, "MenuTests"), "Enabled").PerformClick()
            Assert.Contains(addon.addonEntryPath, IO.File.ReadAllText(App_Data() & "addons\settings.xml"))
            menuItem(menuItem(console.AddonsMenu, "MenuTests"), "Execute").PerformClick()
            Assert.Equal(150, show.cues.BPM)

            menuItem(menuItem(console.AddonsMenu, "MenuTests"), "Enabled").PerformClick()
            Assert.DoesNotContain(addon.addonEntryPath, IO.File.ReadAllText(App_Data() & "addons\settings.xml"))
            Assert.False(menuItem(menuItem(console.AddonsMenu, "MenuTests"), "Execute").Enabled)
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub EnabledAddonsStartWithTheConsoleAndStopWithIt()
        NewAppData()
        IO.Directory.CreateDirectory(App_Data() & "addons\Hooks")
        IO.File.WriteAllText(App_Data() & "addons\Hooks\base.py", String.Join(vbLf, {
            "def onStartup():",
            "    api.cues.addCue('Started', 4, '', True)",
            "def onShutdown():",
            "    api.setBPM(90)"}) & vbLf)
        ' Enabled addons are kept by the path the console loads them from.
        Dim entry As String = My.Computer.FileSystem.GetDirectories(App_Data() & "addons\").Single() & "\base.py"
        IO.File.WriteAllText(App_Data() & "addons\settings.xml", "<enabledAddons>" & vbCrLf & "<addon>" & entry & "</addon>" & vbCrLf & "</enabledAddons>")
        Dim console As MainUIForm = StartConsole()
        Dim show As ShowData = console.showManager
        Try
            Assert.Contains("Started", cueNames(show))
        Finally
            CloseConsole(console)
        End Try
        Assert.Equal(90, show.cues.BPM)
    End Sub

    <Fact>
    Public Sub AudioPlayerWindowOpensAndHidesWhenClosed()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Try
            console.AudioPlayerMenuItem.PerformClick()
            Dim player As Form = Application.OpenForms.OfType(Of Form).Single(Function(f) f.Controls.OfType(Of audioPlayer).Any())
            Assert.True(player.Visible)
            player.Close()
            Assert.False(player.Visible)
            console.AudioPlayerMenuItem.PerformClick()
            Assert.True(player.Visible)
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub MobileControlShowsTheCodeForThisMachinesAddress()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Try
            Dim code As String = Nothing
            Answer(Of qrCodeDialog)(Sub(d)
                                        code = d.QrControl.Text
                                        d.OK_Button.PerformClick()
                                    End Sub)
            console.MobileControlMenuItem.PerformClick()
            Assert.Equal(GetIPAddress().ToString(), code)
        Finally
            CloseConsole(console)
        End Try
    End Sub

End Class
