''' <summary>
''' The art the panels load by name and the cursors the timeline and groups panels set are in the
''' program (as blank placeholders).
''' </summary>
Public Class ResourceTests

    <Fact>
    Public Sub PanelArtAndCursorsLoad()
        Assert.False(uiElements.getImageBounds("Timeline-Buttons-BG.png").IsEmpty)
        Using gr As Graphics = Graphics.FromImage(New Bitmap(40, 40))
            uiElements.addEmbeddedImage("btnPlay_down.png", New Rectangle(0, 0, 40, 40), gr, ImageLayout.Zoom)
        End Using
        Using cursor As New Cursor(Valnevo.My.Resources.ZoomCursor.Handle)
            Assert.NotEqual(IntPtr.Zero, cursor.Handle)
        End Using
    End Sub

End Class
