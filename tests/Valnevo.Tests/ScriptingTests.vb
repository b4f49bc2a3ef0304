''' <summary>
''' Python in the running show: an add-on drives the show through api, and a Python effect and a
''' Python profile set a fixture's channels in the output loop.
''' </summary>
Public Class ScriptingTests

    Private Shared Sub WriteData(path As String, ParamArray lines As String())
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Common.App_Data() & path))
        IO.File.WriteAllText(Common.App_Data() & path, String.Join(vbLf, lines) & vbLf)
    End Sub

    ''' <summary>
    ''' The output loop's pass, without sending: the level of universe 0's first channel.
    ''' </summary>
    Private Shared Function OutputPass(sm As ShowData) As Integer
        sm.Effects.Process()
        sm.groups.preOutput()
        sm.groups.outputDMX()
        Return sm.outputData.getDMX(0)(0)
    End Function

    <Fact>
    Public Sub AnEnabledAddonsHooksDriveTheShowThroughApi()
        NewAppData()
        WriteData("addons\ScriptingTests\base.py",
                  "def onStartup():",
                  "    api.groups.setAttribute('Intensity', 40000, '0')",
                  "def onExecute():",
                  "    api.cues.addCue('Scripted', 0, '', True)")
        Try
            Dim sm As ShowData = NewShow()
            Dim dimmer As Group = AddDimmer(sm)
            ' The main window hands a cue added by a script to CueManagement.
            AddHandler sm.addNewCue, Sub(name, time, parent, rebuildTracking) sm.cueManager.addCue(name, time, parent, rebuildTracking)

            ' A disabled add-on gets no hooks.
            sm.api.onStartup()
            Assert.Equal(0, dimmer.getOutputValue(AttributeRegistry.getIndex("Intensity")))

            Dim addon As Addon = sm.api.addons.Find(Function(a) a.addonName = "ScriptingTests")
            sm.settings.setEnabledAddons(New List(Of String) From {addon.addonEntryPath})
            sm.api.updateEnabledAddons()
            sm.api.onStartup()
            Assert.Equal(40000, dimmer.getOutputValue(AttributeRegistry.getIndex("Intensity")))

            Dim cues As Integer = sm.cues.getChildCount()
            sm.api.executeScript("ScriptingTests")
            Assert.Equal(cues + 1, sm.cues.getChildCount())
            Assert.Contains("Scripted", Enumerable.Range(0, cues + 1).Select(Function(i) sm.cues.getChild(i).getName()))
        Finally
            IO.Directory.Delete(Common.App_Data() & "addons\ScriptingTests", True)
        End Try
    End Sub

    <Fact>
    Public Sub APythonEffectAndAPythonProfileSetTheFixturesChannels()
        NewAppData()
        Dim sm As ShowData = NewShow()
        Dim dimmer As Group = AddDimmer(sm)
        dimmer.setOverrideValue(AttributeRegistry.getIndex("Intensity"), 25600)
        Assert.Equal(100, OutputPass(sm))

        WriteData("effects\ScriptingTests.effect",
                  "def initialize():",
                  "    attributes.addAttribute('Intensity', 0)",
                  "    effect.stepSize = 1",
                  "def processEffect():",
                  "    attributes.getAttributeByIndex(0).value = 25600")
        sm.Effects.addEffect(New List(Of Group) From {dimmer}, "effects\ScriptingTests.effect", "ScriptingTests")
        sm.Effects.setEffectEnabled(sm.Effects.getAllEffectData()(0).id, True)
        Assert.Equal(200, OutputPass(sm))
    End Sub

    <Fact>
    Public Sub ScriptsWithASyntaxErrorAreReportedAndTheShowRunsOn()
        NewAppData()
        WriteData("addons\ScriptingTestsBroken\base.py", "def onExecute(:")
        WriteData("profiles\ScriptingTestsBroken.prf", "def initialize(:")
        WriteData("effects\ScriptingTestsBroken.effect", "def processEffect(:")
        Try
            Dim sm As ShowData = NewShow()
            Dim addon As Addon = sm.api.addons.Find(Function(a) a.addonName = "ScriptingTestsBroken")
            sm.settings.setEnabledAddons(New List(Of String) From {addon.addonEntryPath})
            sm.api.updateEnabledAddons()
            sm.api.executeScript("ScriptingTestsBroken")

            Dim broken As New Profile(sm.outputData, "profiles\ScriptingTestsBroken.prf")
            Assert.True(broken.profileFailed)
            Dim fixture As Group = AddDimmer(sm)

            Dim logged As Long = If(IO.File.Exists(Common.App_Data() & "log.txt"), New IO.FileInfo(Common.App_Data() & "log.txt").Length, 0)
            sm.Effects.addEffect(New List(Of Group) From {fixture}, "effects\ScriptingTestsBroken.effect", "ScriptingTestsBroken")
            Dim log As String = IO.File.ReadAllText(Common.App_Data() & "log.txt").Substring(CInt(logged))
            Assert.Contains("invalid syntax", log)

            sm.Effects.setEffectEnabled(sm.Effects.getAllEffectData()(0).id, True)
            Assert.Equal(0, OutputPass(sm))
        Finally
            IO.Directory.Delete(Common.App_Data() & "addons\ScriptingTestsBroken", True)
        End Try
    End Sub

End Class
