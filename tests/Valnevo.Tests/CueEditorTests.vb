Imports System.Reflection

''' <summary>
''' The cue editor on the selected cue: a tracked value changed from its row's value box.
''' </summary>
Public Class CueEditorTests

    Private Const members As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    Private Shared Sub Mouse(editor As CueEditorPanel, handler As String, y As Integer)
        editor.GetType().GetMethod(handler, members).Invoke(editor, {editor, New MouseEventArgs(MouseButtons.Left, 1, 40, y, 0)})
    End Sub

    <Fact>
    Public Sub DraggingAValueBoxChangesTheCuesKeyAndTheOutput()
        NewAppData()
        ' Inside the cue, past its fade in.
        TimeHandler.time = 3
        Dim console As MainUIForm = StartConsole()
        Try
            Dim show As ShowData = console.showManager
            Dim intensity As Integer = AttributeRegistry.getIndex("Intensity")
            Dim dimmer As Group = AddDimmer(show)
            dimmer.setOverrideValue(intensity, 20000)
            Dim c As Cue = show.cueManager.addCue("Cue 1", 0, show.cues)
            show.selectedCues = New List(Of Cue) From {c}
            ' The layout the editor paints: the group's title row at y 38, then its intensity row,
            ' whose value box spans x 20 to 60 and y 59 to 77.
            Dim editor As CueEditorPanel = console.panels.OfType(Of CueEditorPanel).Single()
            editor.GetType().GetMethod("buildGroups", members).Invoke(editor, Nothing)

            ' Dragged 40 px up: 40 steps of 256.
            Mouse(editor, "cueViewer_MouseDown", 68)
            Mouse(editor, "cueViewer_MouseMove", 28)
            Mouse(editor, "cueViewer_MouseUp", 28)
            Dim keys As List(Of AttributeData.keyframe) = c.getTrackingData().Single(Function(d) d.groupID = dimmer.getID()).attributes.getAttribute(intensity).values
            Assert.Equal({"0 30240"}, keys.Select(Function(k) k.time & " " & k.value))
            WaitFor(Function() dimmer.getOutputValue(intensity) = 30240)
        Finally
            CloseConsole(console)
        End Try
    End Sub

End Class
