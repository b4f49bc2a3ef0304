''' <summary>
''' The rules every panel rests on: the panel's input reaches its elements, and its scroll bar
''' keeps to its range and reports each move.
''' </summary>
Public Class ContainerTests

    ''' <summary>
    ''' A panel that lets the test hand it input as Windows Forms does.
    ''' </summary>
    Private Class Panel
        Inherits Container
        Public Sub Down(e As MouseEventArgs)
            OnMouseDown(e)
        End Sub
        Public Sub Move(e As MouseEventArgs)
            OnMouseMove(e)
        End Sub
        Public Sub Up(e As MouseEventArgs)
            OnMouseUp(e)
        End Sub
        Public Sub Press(e As MouseEventArgs)
            OnMouseDown(e)
            OnMouseUp(e)
            OnMouseClick(e)
        End Sub
        Public Sub Wheel(e As MouseEventArgs)
            OnMouseWheel(e)
        End Sub
        Public Sub Key(keyData As Keys)
            OnKeyDown(New KeyEventArgs(keyData))
        End Sub
        Public Sub Type(c As Char)
            OnKeyPress(New KeyPressEventArgs(c))
        End Sub
    End Class

    Private Shared Function At(x As Integer, y As Integer, Optional delta As Integer = 0) As MouseEventArgs
        Return New MouseEventArgs(MouseButtons.Left, 1, x, y, delta)
    End Function

    <Fact>
    Public Sub AClickReachesOnlyTheFirstElementUnderIt()
        Using panel As New Panel With {.Size = New Size(200, 100)}
            Dim path As New BindingPath("Container Tests " & Guid.NewGuid.ToString)
            Dim clicked As New List(Of String)
            Dim buttons As New List(Of ButtonControl)
            For Each b In {New Rectangle(0, 0, 50, 20), New Rectangle(60, 0, 50, 20), New Rectangle(60, 0, 50, 20)}
                Dim button As New ButtonControl(panel, path.Append(buttons.Count.ToString)) With {.Bounds = b, .Name = buttons.Count.ToString}
                AddHandler button.MouseClick, Sub(sender, e) clicked.Add(DirectCast(sender, ButtonControl).Name)
                panel.uiControls.Add(button)
                buttons.Add(button)
            Next

            panel.Press(At(70, 10))
            Assert.Equal({"1"}, clicked)
            panel.Press(At(150, 50))
            Assert.Equal({"1"}, clicked)
        End Using
    End Sub

    <Fact>
    Public Sub TheScrollBarKeepsToItsRangeAndReportsEachMove()
        Using panel As New Panel
            Dim moves As New List(Of Integer)
            AddHandler panel.ScrollChanged, Sub(dir, pos)
                                                Assert.Equal(Orientation.Vertical, dir)
                                                moves.Add(pos)
                                            End Sub
            panel.vScrollBar.enabled = True
            panel.vScrollBar.Max = 300
            panel.Size = New Size(100, 100)
            Dim bar As Rectangle = panel.vScrollBar.bounds
            Assert.False(bar.IsEmpty)

            ' Dragging the thumb far past the bottom stops at the content's end less the panel.
            panel.Down(At(bar.X + 2, bar.Y + 2))
            panel.Move(At(bar.X + 2, 1000))
            panel.Up(At(bar.X + 2, 1000))
            Assert.Equal(200, panel.vScrollBar.scrollPos)
            Assert.Equal({200}, moves)
            Assert.False(panel.vScrollBar.dragging)

            ' The wheel scrolls back up and stops at the top.
            panel.Wheel(At(50, 50, 120 * 10))
            Assert.Equal(0, panel.vScrollBar.scrollPos)
            Assert.Equal({200, 0}, moves)
        End Using
    End Sub

    <Fact>
    Public Sub AMinusAloneTypedIntoAScrubIsDropped()
        Using panel As New Panel
            Dim scrub As New ScrubControl(panel, New BindingPath("Container Tests " & Guid.NewGuid.ToString)) With {.valueMode = uiElements.ValueMode.Value_Percent, .mouseHover = True}
            scrub.setValueSilently(0.5)
            scrub.Control_KeyUp(panel, New KeyEventArgs(Keys.Subtract))
            scrub.Control_KeyUp(panel, New KeyEventArgs(Keys.Enter))
            Assert.Equal(0.5, scrub.Value)
        End Using
    End Sub

    <Fact>
    Public Sub EachAddValueWithinTheGateIntervalCounts()
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        Using panel As New Panel
            Dim control As New DoubleValueControl(panel, New BindingPath("Container Tests " & Guid.NewGuid.ToString))
            For i = 1 To 3
                control.AddValue = 0.1
            Next
            WaitFor(Function() Math.Abs(control.Value - 0.3) < 0.000001, 1000)
        End Using
    End Sub

    <Fact>
    Public Sub TextTypedAfterTheFirstClickGoesAtTheEndAndASelectionStopsThere()
        Using panel As New Panel With {.Size = New Size(200, 100)}
            Dim box As New TextBoxControl(panel, New BindingPath("Container Tests " & Guid.NewGuid.ToString)) With {.Bounds = New Rectangle(0, 0, 100, 20), .Name = "12"}
            panel.uiControls.Add(box)

            panel.Move(At(50, 10))
            panel.Press(At(50, 10))
            panel.Type("3"c)
            Assert.Equal("123", box.Name)

            ' Shift+Right past the last character selects no further, so Delete takes only "3".
            panel.Key(Keys.Left)
            panel.Key(Keys.Right Or Keys.Shift)
            panel.Key(Keys.Right Or Keys.Shift)
            panel.Key(Keys.Delete)
            Assert.Equal("12", box.Name)
        End Using
    End Sub

End Class
