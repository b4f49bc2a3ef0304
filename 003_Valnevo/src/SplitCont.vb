' Paints the split container's surface black, repaints it on every resize, and starts a 100 ms
' timer once the window handle exists to force one extra repaint shortly after the control
' appears.
Partial Public Class SplitCont
    Inherits SplitContainer

    Private WithEvents t As Timer

    Public Sub New()
        t = New Timer
    End Sub

    Private Sub SplitCont_HandleCreated(sender As Object, e As EventArgs) Handles Me.HandleCreated
        t.Interval = 100
        t.Enabled = True
    End Sub

    Public Sub SplitCont_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(Color.Black)
    End Sub

    Private Sub SplitCont_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Me.Invalidate()
    End Sub

    Private Sub t_Tick(sender As Object, e As EventArgs) Handles t.Tick
        Me.Invalidate()
        ' Disabling the timer inside its own Tick makes it fire only once per handle creation.
        t.Enabled = False
    End Sub
End Class
