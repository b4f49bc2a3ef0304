Imports System.Reflection

''' <summary>
''' A palette made and updated from the palette panel of the running console.
''' </summary>
Public Class PaletteUpdateTests

    Private Const members As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    <Fact>
    Public Sub UpdatePaletteFromItsButtonsMenuRecordsTheNewLevel()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            Dim intensity As Integer = AttributeRegistry.getIndex("Intensity")
            Dim dimmer As Group = AddDimmer(show)
            dimmer.setOverrideValue(intensity, 40000)
            Dim palettes As PalettesPanel = console.panels.OfType(Of PalettesPanel).Single()
            AddPalette(palettes, "Warm")

            ' Update Palette from the menu of the palette's button, with the fixture at 10000.
            dimmer.setOverrideValue(intensity, 10000)
            Choose(CType(GetType(PalettesPanel).GetField("context", members).GetValue(palettes), ContextMenu), "Update Palette")
            Answer(Of attributeDialog)(Sub(d) d.OK_Button.PerformClick())
            Dim warm As paletteButton = CType(GetType(PalettesPanel).GetField("buttons", members).GetValue(palettes), List(Of paletteButton)).Single()
            GetType(PalettesPanel).GetMethod("paletteButton_MouseUp", members).Invoke(palettes, {warm.button, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0)})
            Assert.Contains("<value>10000</value>", IO.File.ReadAllText(App_Data() & "show\palettes.xml"))
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub APaletteAddedAfterTheLastGroupWasDeletedGetsAButton()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            AddDimmer(show).setOverrideValue(AttributeRegistry.getIndex("Intensity"), 40000)
            Dim palettes As PalettesPanel = console.panels.OfType(Of PalettesPanel).Single()
            ' Delete Group on the only group, as its title bar's menu does.
            Dim groups As List(Of paletteGroup) = CType(GetType(PalettesPanel).GetField("groupList", members).GetValue(palettes), List(Of paletteGroup))
            GetType(PalettesPanel).GetField("selectedGroup", members).SetValue(palettes, groups.Single())
            AnswerWith("Yes")
            GetType(PalettesPanel).GetMethod("deletePaletteGroup", members).Invoke(palettes, {Nothing, EventArgs.Empty})
            Assert.Empty(groups)

            AddPalette(palettes, "Warm")
            Dim warm As paletteButton = CType(GetType(PalettesPanel).GetField("buttons", members).GetValue(palettes), List(Of paletteButton)).Single()
            Assert.Equal("Warm", show.palettes.getPaletteName(warm.pPalette))
        Finally
            CloseConsole(console)
        End Try
    End Sub

    ''' <summary>
    ''' Add Palette, named and with the tracked attributes kept.
    ''' </summary>
    Private Sub AddPalette(palettes As PalettesPanel, name As String)
        Answer(Of TextDialog)(Sub(d)
                                  d.TextBox1.Text = name
                                  d.OK_Button.PerformClick()
                              End Sub)
        Answer(Of attributeDialog)(Sub(d) d.OK_Button.PerformClick())
        GetType(PalettesPanel).GetMethod("addPalette", members).Invoke(palettes, {Nothing, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)})
    End Sub

End Class
