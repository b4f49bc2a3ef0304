''' <summary>
''' Fills the whole split container with black on every paint, invalidates it on each resize, and
''' arms a timer when its handle is created so one extra full repaint follows about 100 ms later.
''' </summary>
Public Class VSSplitContainer
    Inherits SplitContainer

#Region "Erstellen des Splitcontainers (Ein kleines Trick damit auch die Grafik verschwindet beim Trennen beider Formen)"

    Private WithEvents t As New Timer


    'Ereignis zur Verschönerung des Splitcontainers
    Private Sub SplitCont_HandleCreated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.HandleCreated
        t.Interval = 100
        t.Enabled = True
    End Sub


    'Custom Drawing event
    Sub SplitCont_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles MyBase.Paint
        'clear the entire splitter
        e.Graphics.Clear(Color.Black)
    End Sub

    'Verhindert Schmiereien
    Private Sub SplitCont_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Resize
        ' Repaint everything, not only the newly exposed strip, so no stale pixels remain.
        Invalidate()
    End Sub

    'sortgt für den Tick
    Private Sub t_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles t.Tick
        Invalidate()
        ' Stopping after the first tick makes the delayed repaint one-shot; a recreated handle
        ' arms it again.
        Me.t.Enabled = False
    End Sub
#End Region

    Sub New()
        MyBase.New()
    End Sub

End Class
