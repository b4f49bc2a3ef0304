Imports System.Reflection

''' <summary>
''' The stand-alone audio player, driven as a user drives it: a file dropped on it, its buttons
''' clicked and its position fader pressed. What it shows (the fader) is read after each paint.
''' </summary>
Public Class AudioPlayerTests

    ''' <summary>
    ''' The player with its input and paint reachable, as the window would deliver them.
    ''' </summary>
    Private Class Player
        Inherits audioPlayer

        Public Sub Drop(file As String, ByRef effect As DragDropEffects)
            Dim e As New DragEventArgs(New DataObject(DataFormats.FileDrop, {file}), 0, 10, 10, DragDropEffects.All, DragDropEffects.None)
            OnDragEnter(e)
            effect = e.Effect
            If e.Effect <> DragDropEffects.None Then OnDragDrop(e)
        End Sub

        ''' <summary>
        ''' Clicks the middle of the named element (the elements are laid out as the player paints).
        ''' </summary>
        Public Sub Click(element As String)
            Dim b As Rectangle = Part(element).Bounds
            Dim e As New MouseEventArgs(MouseButtons.Left, 1, b.X + b.Width \ 2, b.Y + b.Height \ 2, 0)
            OnMouseDown(e)
            OnMouseUp(e)
            OnMouseClick(e)
        End Sub

        ''' <summary>
        ''' Paints the player and returns where its fader shows the track to be (0 to 1).
        ''' </summary>
        Public Function Shown() As Double
            Using bmp As New Bitmap(Width, Height), gr As Graphics = Graphics.FromImage(bmp)
                OnPaint(New PaintEventArgs(gr, ClientRectangle))
            End Using
            Return DirectCast(Part("progressFader"), uiFader).Value
        End Function

        ''' <summary>
        ''' Paints until the fader shows the track past the given point (the sound output moves on a
        ''' pool thread, which a busy test run may start late); gives up after five seconds.
        ''' </summary>
        Public Function ShownPast(point As Double) As Double
            Dim clock As Stopwatch = Stopwatch.StartNew()
            Dim at As Double = Shown()
            While at <= point AndAlso clock.ElapsedMilliseconds < 5000
                Threading.Thread.Sleep(20)
                at = Shown()
            End While
            Return at
        End Function

        Public Function Part(name As String) As BaseControl
            Return DirectCast(GetType(audioPlayer).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Me), BaseControl)
        End Function
    End Class

    <Fact>
    Public Sub DroppedFilePlaysPausesSeeksAndStops()
        NewAppData(False)
        Dim wav As String = WriteWav(10)
        Using player As New Player With {.Size = New Size(400, 60)}
            Dim effect As DragDropEffects
            player.Drop(wav, effect)
            Assert.Equal(DragDropEffects.All, effect)
            Assert.Equal(0, player.Shown())

            player.Click("playAudioButton")
            ' A fifth of a second of a ten-second track is 0.02.
            Assert.True(player.ShownPast(0.02) > 0.02)

            player.Click("playAudioButton")
            Dim paused As Double = player.Shown()
            Threading.Thread.Sleep(300)
            Assert.Equal(paused, player.Shown(), 3)

            player.Click("progressFader")
            Dim sought As Double = player.Shown()
            Assert.InRange(sought, 0.45, 0.55)

            player.Click("playAudioButton")
            Assert.True(player.ShownPast(sought) > sought)
            player.Click("stopAudioButton")
            Dim stopped As Double = player.Shown()
            Assert.Equal(0.0, stopped, 3)
            Threading.Thread.Sleep(300)
            Assert.Equal(stopped, player.Shown(), 3)
        End Using
        IO.File.Delete(wav)
    End Sub

    <Fact>
    Public Sub DropOfAnotherKindOfFileIsRefused()
        Using player As New Player With {.Size = New Size(400, 60)}
            Dim effect As DragDropEffects
            player.Drop("/tmp/notes.txt", effect)
            Assert.Equal(DragDropEffects.None, effect)
        End Using
    End Sub

End Class
