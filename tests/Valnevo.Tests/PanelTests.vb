Imports System.Reflection

''' <summary>
''' The intensity, positioner and effect settings panels as the main window makes and joins them:
''' each driven through its own elements on the console's show in a fresh App_Data, with two dimmers
''' selected.
''' </summary>
Public Class PanelTests

    Private Shared ReadOnly Property Intensity As Integer
        Get
            Return AttributeRegistry.getIndex("Intensity")
        End Get
    End Property

    Private Shared Function SelectTwoDimmers(ByVal show As ShowData) As List(Of Group)
        Dim dimmers As New List(Of Group) From {AddDimmer(show, 0, "A"), AddDimmer(show, 1, "B")}
        show.selectedGroups.AddRange(dimmers)
        Return dimmers
    End Function

    ''' <summary>
    ''' A click in the middle of an element, handed on by the panel as the window hands it in.
    ''' </summary>
    Private Shared Sub Click(ByVal panel As Container, ByVal element As BaseControl)
        Dim centre As Point = element.Bounds.Location + New Size(element.Bounds.Width \ 2, element.Bounds.Height \ 2)
        For Each handler In {"OnMouseDown", "OnMouseUp", "OnMouseClick"}
            GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(panel, {New MouseEventArgs(MouseButtons.Left, 1, centre.X, centre.Y, 0)})
        Next
    End Sub

    Private Shared Function Level(ByVal show As ShowData, ByVal channel As Integer) As Integer
        Return show.outputData.getDMX(0)(channel)
    End Function

    <Fact>
    Public Sub TheIntensityFaderSetsShowsAndReleasesTheSelectedFixtures()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            show.groupManager.crossfadeEnabled = False
            Dim dimmers As List(Of Group) = SelectTwoDimmers(show)
            Dim panel As IntensityPanel = console.panels.OfType(Of IntensityPanel).Single()
            Dim fader As FaderControl = panel.uiControls.OfType(Of FaderControl).Single()

            fader.SetUnGatedValue(0.5)
            ' The first wait in each test outlasts evaluation mode's blackout at the start.
            WaitFor(Function() Level(show, 0) = 128 AndAlso Level(show, 1) = 128, 10000)

            ' R releases the selection's Intensity.
            GetType(Control).GetMethod("OnKeyUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(panel, {New KeyEventArgs(Keys.R)})
            WaitFor(Function() Level(show, 0) = 0 AndAlso Level(show, 1) = 0)

            ' The fader shows a level set on the group itself, as the node profile editor sets it.
            dimmers(1).setSingleAttribute(Intensity, 16384)
            panel.Refresh()
            Assert.Equal(0.25, fader.Value, 3)
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub TheEffectSettingsFollowTheSelectionsEffectAndGoIntoItsCue()
        NewAppData()
        IO.File.WriteAllText(App_Data() & "effects\Level.effect", String.Join(vbLf,
            "def initialize():",
            "    attributes.addAttribute('Intensity', 0)",
            "    interface.addControl('Level', 0, 0.5)",
            "    effect.stepSize = 1",
            "def processEffect():",
            "    attributes.getAttributeByIndex(0).value = int(interface.getValue('Level') * 51200)") & vbLf)
        TimeHandler.time = 0
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            SelectTwoDimmers(show)
            Dim panel As EffectSettingsPanel = console.panels.OfType(Of EffectSettingsPanel).Single()
            Dim effects As EffectsPanel = console.panels.OfType(Of EffectsPanel).Single()
            ' The effects panel applies an effect from the library to the selection.
            DirectCast(GetType(EffectsPanel).GetField("EffectSelectedEvent", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(effects), [Delegate]).DynamicInvoke("effects\Level.effect", "Level")

            ' The output loop builds the effect's section: its toggle, controls and switches.
            WaitFor(Function() panel.uiControls.OfType(Of EffectsControl).Count = 1 AndAlso Level(show, 0) = 100, 10000)
            Dim enable As ToggleControl = panel.uiControls.OfType(Of ToggleControl)().First()
            Dim control As DoubleValueControl = panel.uiControls.OfType(Of EffectsControl).Single().controls.Single()
            Click(panel, enable)
            WaitFor(Function() Level(show, 0) = 0)
            Click(panel, enable)
            control.SetUnGatedValue(1)
            WaitFor(Function() Level(show, 0) = 200 AndAlso Level(show, 1) = 200)

            ' Recorded, the effect runs from its cue; its switches and keyframes are saved there.
            console.GetType().GetMethod("transportButton", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(console, {CueControlsPanel.buttonType.AddCue})
            Dim cues As String = App_Data() & "show\cues\Cues.xml"
            WaitFor(Function() panel.uiControls.OfType(Of ButtonControl).Any(Function(b) b.Name = "Add Key" AndAlso b.Visible))
            Assert.Contains("<effectFadeIn>True</effectFadeIn>", IO.File.ReadAllText(cues))
            Click(panel, panel.uiControls.OfType(Of ToggleControl).Single(Function(t) t.Name = "Fade In"))
            Assert.Contains("<effectFadeIn>False</effectFadeIn>", IO.File.ReadAllText(cues))
            Click(panel, panel.uiControls.OfType(Of ButtonControl).Single(Function(b) b.Name = "Add Key"))
            Assert.Contains("<keySettingName>Level</keySettingName>", IO.File.ReadAllText(cues))
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub AChannelCheckEndsWhenTheButtonIsReleasedOffItsChannel()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            Dim view As DMXViewPanel = console.panels.OfType(Of DMXViewPanel).Single()
            ' Painting lays out the channel cells.
            Using b As New Bitmap(view.Width, view.Height)
                view.DrawToBitmap(b, view.ClientRectangle)
            End Using
            Dim cell As Rectangle = DirectCast(GetType(DMXViewPanel).GetField("channelBounds", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(view), Rectangle())(0)
            GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(view, {New MouseEventArgs(MouseButtons.Left, 1, cell.X + cell.Width \ 2, cell.Y + cell.Height \ 2, 0)})
            Assert.True(show.outputData.getChannelCheck(0, 0))
            ' Released over the header, off every channel.
            GetType(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(view, {New MouseEventArgs(MouseButtons.Left, 1, cell.X + cell.Width \ 2, 2, 0)})
            Assert.False(show.outputData.getChannelCheck(0, 0))
        Finally
            CloseConsole(console)
        End Try
    End Sub

    <Fact>
    Public Sub APositionerWheelNotchReachesItsBinding()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Try
            Dim positioner As PositionerPanel = console.panels.OfType(Of PositionerPanel).Single()
            Dim binding = DirectCast(GetType(PositionerPanel).GetProperty("yBinding", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(positioner), Bindable)
            Dim reported As New List(Of Double)
            Dim sent As New List(Of Double)
            AddHandler positioner.positionChanged, Sub(x, y, affected) reported.Add(y / 65535)
            AddHandler binding.BindablePropertySet, Sub(sender, name, value) sent.Add(value)
            GetType(Control).GetMethod("OnMouseWheel", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(positioner, {New MouseEventArgs(MouseButtons.None, 0, positioner.Width \ 2, positioner.Height \ 2, -120)})
            Assert.Single(reported)
            Assert.Equal(reported, sent)
        Finally
            CloseConsole(console)
        End Try
    End Sub

End Class
