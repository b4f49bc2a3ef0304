''' <summary>
''' Undo from the main window's Edit menu on a show opened from App_Data.
''' </summary>
Public Class UndoTests

    <Fact>
    Public Sub TheFirstCueOfAShowIsUndoneInMemoryAndInItsFile()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            ' A fixture added as the groups panel saves it, then the show's first cue: its undo
            ' step goes back to the first recorded one, which holds the cuelist as it was opened.
            Dim dimmer As Group = AddDimmer(show)
            console.files.save(False, True, False, False, True, "Fixture Added")
            show.cueManager.addCue("Cue 1", 0, show.cues)

            console.UndoMenuItem.PerformClick()
            Assert.Equal(0, show.cues.getChildCount())
            Assert.DoesNotContain("Cue 1", IO.File.ReadAllText(App_Data() & "show\cues\Cues.xml"))
            Assert.Equal(dimmer.getID(), show.groups.getChild(0).getID())
        Finally
            CloseConsole(console)
        End Try
    End Sub

End Class
