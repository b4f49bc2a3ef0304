Imports System.Reflection

''' <summary>
''' The patch dialog as the groups panel opens it, and the step-effect editor as the effect browser
''' opens it, each on a show made here with a one-channel dimmer profile in App_Data.
''' </summary>
Public Class FixtureAndStepEffectDialogTests

    Private Const dimmer As String = "profiles\Test\Dimmer\Dimmer.prf"

    ''' <summary>
    ''' A show with its cuelist (the groups panel marks its cues after adding fixtures, and effects
    ''' read its tempo) and the dimmer profile on disk.
    ''' </summary>
    Private Shared Function newShow() As ShowData
        NewAppData()
        Dim show As ShowData = TestConsole.NewShow()
        IO.Directory.CreateDirectory(Common.App_Data() & "profiles\Test\Dimmer")
        IO.File.WriteAllText(Common.App_Data() & dimmer, String.Join(vbLf, {
            "def initialize():",
            "    channels.add(""Dimmer"")",
            "    attributes.addAttribute(""Intensity"", primaryCategory)",
            "def modifyAttributes():",
            "    channels.setValue(0, attributes.getAttributeByIndex(0).value >> 8)"}))
        Return show
    End Function

    <Fact>
    Public Sub AddedFixturesArePatchedOneAfterAnotherAndSavedOnceDone()
        Dim show As ShowData = newShow()
        Using panel As New groupsPanel(show, show.Effects, show.outputData)
            panel.setSelection(New List(Of Group) From {show.groups})
            ' The panel's Add Fixture menu item.
            GetType(groupsPanel).GetMethod("addFixture", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(panel, {panel, EventArgs.Empty})
            Dim dialog As fixtureDialog = Application.OpenForms.OfType(Of fixtureDialog)().Single()

            dialog.cmbManufacturer.SelectedItem = "Test"
            Assert.Equal("Dimmer.prf", dialog.cmbProfile.SelectedItem)
            dialog.txtName.Text = "Dimmer"
            dialog.numAddress.Value = 10
            dialog.OK_Button.PerformClick()
            dialog.OK_Button.PerformClick()
            Assert.Equal(2, show.groups.getChildCount)
            Assert.DoesNotContain(dimmer, IO.File.ReadAllText(Common.App_Data() & "show\groups.xml"))

            dialog.Cancel_Button.PerformClick()
        End Using

        ' Addresses are kept from 0: the second dimmer follows the first's one channel.
        Dim saved As String = IO.File.ReadAllText(Common.App_Data() & "show\groups.xml")
        Assert.Equal(2, saved.Split({"<profile>" & dimmer & "</profile>"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("<address>9</address>" & Environment.NewLine & "<universe>0</universe>", saved)
        Assert.Contains("<address>10</address>" & Environment.NewLine & "<universe>0</universe>", saved)
    End Sub

    <Fact>
    Public Sub ANewStepEffectIsSavedAndRunsOnTheGroupItIsAppliedTo()
        Dim show As ShowData = newShow()
        Dim fixture As New Group("Dimmer", show.Effects)
        fixture.setProfile(New Profile(show.outputData, dimmer))
        show.groups.addChild(fixture)
        Dim intensity As Integer = AttributeRegistry.getIndex("Intensity")

        ' The step takes what the programmer has on the fixture.
        fixture.setOverrideValue(intensity, 40000)
        Using editor As New stepEffectDialog("effects\Chase.xml", show.groups, show, Nothing)
            editor.Show()
            editor.btnAddStep.PerformClick()
            editor.OK_Button.PerformClick()
        End Using
        fixture.clearOverrides()

        show.Effects.addEffect(New List(Of Group) From {fixture}, "effects\Chase.xml", "Chase")
        show.Effects.setEffectEnabled(show.Effects.getAllEffectData()(0).id, True)
        show.Effects.Process()
        fixture.preOutput()
        Assert.Equal(40000, fixture.getProfile.Attributes.getAttribute(intensity).value)
    End Sub

End Class
