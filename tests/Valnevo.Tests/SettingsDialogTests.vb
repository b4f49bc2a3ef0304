''' <summary>
''' The settings dialog's universes, edited as a user edits them from the Settings menu, and the
''' settings file that holds them.
''' </summary>
Public Class SettingsDialogTests

    ''' <summary>
    ''' A universe added with Add is universe 1, as its controls show, so ticking Use Artnet alone
    ''' sends it to Art-Net port address 0 rather than 32767; the file keeps it zero-based.
    ''' </summary>
    <Fact>
    Public Sub AnAddedUniverseIsUniverseOne()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Try
            Answer(Of settingsDialog)(Sub(d)
                                          d.btnAdd.PerformClick()
                                          ' A click on the new row selects it while the list has focus.
                                          d.lvUniverses.Focus()
                                          d.lvUniverses.SelectedItems.Clear()
                                          d.lvUniverses.Items(1).Selected = True
                                          d.chkArtnet.Focus()
                                          d.chkArtnet.Checked = True
                                          d.OK_Button.PerformClick()
                                      End Sub)
            console.SettingsMenu.PerformClick()
            Dim added As SystemSettings.UniverseData = console.showManager.settings.getUniverses()(1)
            Assert.True(added.useArtnet)
            Assert.Equal(1, added.universeNum)
            Assert.Equal(1, added.ESPNetUniverse)
            Dim saved As String = IO.File.ReadAllText(App_Data() & "show\settings.xml")
            Assert.DoesNotContain("<universeNum>" & Environment.NewLine & "-1", saved)
        Finally
            CloseConsole(console)
        End Try
    End Sub

    ''' <summary>
    ''' With its only universe deleted, the dialog takes the universe options and a second Delete
    ''' without throwing, and the list stays empty.
    ''' </summary>
    <Fact>
    Public Sub UniverseOptionsWithNoUniverseLeft()
        NewAppData()
        Using d As New settingsDialog(New SystemSettings(True))
            d.Show()
            Application.DoEvents()
            d.btnDelete.PerformClick()
            d.chkArtnet.Focus()
            d.chkArtnet.Checked = True
            d.chkESPNet.Checked = True
            d.cmbDMX.SelectedIndex = 1
            d.btnDelete.PerformClick()
            Assert.Equal(0, d.values.getUniverseCount())
        End Using
    End Sub

    ''' <summary>
    ''' A binding device whose name holds "&amp;" comes back from settings.xml, and so do the
    ''' settings written after it.
    ''' </summary>
    <Fact>
    Public Sub ABindingDeviceNameWithAnAmpersandIsSavedAndLoaded()
        NewAppData()
        Dim settings As New SystemSettings(True)
        settings.midiBindingIn.Add("Keys & Pads")
        settings.CueLength = 7
        settings.Save()
        Dim loaded As New SystemSettings(True)
        Assert.Equal({"Keys & Pads"}, loaded.midiBindingIn)
        Assert.Equal(7.0, loaded.CueLength)
    End Sub

End Class
