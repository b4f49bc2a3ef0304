''' <summary>
''' The main window's layout and keys as a user meets them: a splitter moved by hand is saved and
''' read back, and a letter typed on a panel is left to the panel by the menu.
''' </summary>
Public Class LayoutAndKeysTests

    ''' <summary>
    ''' The splitter between the groups panel and the rest of the top row.
    ''' </summary>
    Private Shared Function groupsSplitter(ByVal console As MainUIForm) As SplitContainer
        Return DirectCast(console.panels.OfType(Of groupsPanel).Single().Parent.Parent, SplitContainer)
    End Function

    <Fact>
    Public Sub AMovedSplitterIsSavedAndReadBackWithoutSaving()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Try
            ' The end of a drag sets the distance.
            groupsSplitter(console).SplitterDistance = 300
            Assert.Equal("Layout Changed", console.files.getUndoList()(0))
            Assert.Contains("<splitDistance>300</splitDistance>", IO.File.ReadAllText(App_Data() & "show\interface.xml"))

            ' Read back as at the next start: the splitters are built again and every distance set.
            console.files.loadInterface()
            Assert.Equal(300, groupsSplitter(console).SplitterDistance)
            Assert.Equal(1, console.files.getUndoList().Where(Function(d) d = "Layout Changed").Count())
        Finally
            CloseConsole(console)
        End Try
    End Sub

    ''' <summary>
    ''' F on the timeline toggles Follow/Hold. The letter is handed to the panel that has focus as
    ''' the window's message loop hands a typed character on: the menu, whose File item is &amp;File,
    ''' leaves it to the panel and stays shut.
    ''' </summary>
    <Fact>
    Public Sub ALetterTypedOnTheTimelineIsLeftToIt()
        NewAppData()
        Dim console As MainUIForm = StartConsole()
        Try
            Dim timeline As TimelinePanel = console.panels.OfType(Of TimelinePanel).Single()
            timeline.Focus()
            Dim typed As Message = Message.Create(timeline.Handle, &H102, New IntPtr(AscW("f"c)), IntPtr.Zero)
            Assert.False(timeline.PreProcessMessage(typed))
            Assert.False(console.FileMenu.DropDown.Visible)
        Finally
            CloseConsole(console)
        End Try
    End Sub

End Class
