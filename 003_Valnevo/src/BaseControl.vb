''' <summary>
''' BaseControl is an abstract, self-drawn widget that keeps its own rectangle and a list of child
''' controls, and passes Windows Forms mouse and keyboard input down that tree. Most handlers
''' forward to the children in list order first and stop at the first child that sets Handled. The
''' control then raises its own event only when the point lies in its bounds (or, for keys, while
''' hovered) and no child took it. Drawing works the same way: draw paints visible children not yet
''' drawn, and resetDrawn clears those flags before the next pass. Changing X, Y, Width, Height or
''' Bounds calls Control_Resize, which raises Resized here and on every descendant.
''' </summary>
Public MustInherit Class BaseControl
    Inherits Bindable

    Public Event MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event GlobalMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

    Public Event KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
    Public Event KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
    Public Event KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)


    Public Event Resized(ByVal sender As Object, ByVal e As System.EventArgs)


    ''' <summary>
    ''' Until it is set, a control sits at the origin with a size of 100 by 10.
    ''' </summary>
    Private _bounds As New Rectangle(0, 0, 100, 10)
    ''' <summary>
    ''' When True, hovering leaves Focused alone in Control_MouseMove, so focus changes only through
    ''' Control_MouseDown.
    ''' </summary>
    Public ClickToFocus As Boolean = False

    Public Property Bounds As Rectangle
        Get
            Return _bounds
        End Get
        Set(value As Rectangle)
            ' Assigning an equal rectangle raises no Resized.
            If _bounds <> value Then
                _bounds = value
                ' The same sender is passed down, so each descendant's Resized names this control
                ' as sender.
                Control_Resize(Me, New EventArgs)
            End If
        End Set
    End Property

    Public Property X As Integer
        Get
            Return _bounds.X
        End Get
        Set(value As Integer)
            If _bounds.X <> value Then
                _bounds.X = value
                Control_Resize(Me, New EventArgs)
            End If
        End Set
    End Property
    Public Property Y As Integer
        Get
            Return _bounds.Y
        End Get
        Set(value As Integer)
            If _bounds.Y <> value Then
                _bounds.Y = value
                Control_Resize(Me, New EventArgs)
            End If
        End Set
    End Property
    Public Property Width As Integer
        Get
            Return _bounds.Width
        End Get
        Set(value As Integer)
            If _bounds.Width <> value Then
                _bounds.Width = value
                Control_Resize(Me, New EventArgs)
            End If
        End Set
    End Property

    Public Property Height As Integer
        Get
            Return _bounds.Height
        End Get
        Set(value As Integer)
            If _bounds.Height <> value Then
                _bounds.Height = value
                Control_Resize(Me, New EventArgs)
            End If
        End Set
    End Property

    Public Property Location As Point
        Get
            Return _bounds.Location
        End Get
        Set(value As Point)
            ' Unlike X, Y, Width, Height and Bounds, this setter does not call Control_Resize, so
            ' no Resized is raised.
            _bounds.Location = value
        End Set
    End Property

    Public Property Size As Size
        Get
            Return _bounds.Size
        End Get
        Set(value As Size)
            ' Like Location, this setter skips Control_Resize.
            _bounds.Size = value
        End Set
    End Property

    ''' <summary>
    ''' Set by draw and cleared by resetDrawn; a parent's draw skips children already drawn in the
    ''' current pass.
    ''' </summary>
    Private _drawn As Boolean
    Public ReadOnly Property Drawn As Boolean
        Get
            Return _drawn
        End Get
    End Property

    Public Property Dock As DockStyle = DockStyle.None

    Public Property Anchor As AnchorStyles = AnchorStyles.None


    ''' <summary>
    ''' While False, Layout does nothing; SuspendLayout and ResumeLayout toggle it.
    ''' </summary>
    Private doLayout As Boolean = True
    Public MustOverride Sub ControlLayout()

    Public Sub SuspendLayout()
        doLayout = False
    End Sub
    Public Sub ResumeLayout()
        ' Resuming calls Layout at once, so changes made while suspended are laid out in a single
        ' pass.
        doLayout = True
        Layout()
    End Sub
    Public Sub Layout()
        If doLayout Then ControlLayout()
    End Sub


    Public WithEvents Parent As Container
    Public contextMenu As ContextMenuStrip

    Public Name As String = ""
    Public Focused As Boolean
    ''' <summary>
    ''' Reset at the start of each handler and read by the parent to stop forwarding to later
    ''' siblings.
    ''' </summary>
    Public Handled As Boolean
    Public Enabled As Boolean = True

    ''' <summary>
    ''' e.Location is never translated, so Bounds at every level share one coordinate space. For
    ''' example, a child at (10,10,50,20) and a click at (20,15) make the child raise MouseClick,
    ''' and the parent then skips its own event even though the point is in its bounds too.
    ''' </summary>
    Public Sub Control_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Handled = False
        If Visible Then
            For Each c In uiControls
                c.Control_MouseClick(Me, e)
                If c.Handled Then
                    Handled = True
                    Exit For
                End If
            Next
        End If

        If Bounds.Contains(e.Location) And Visible And Not Handled Then
            RaiseEvent MouseClick(Me, e)
            Handled = True
        End If
    End Sub

    Public Sub Control_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Handled = False
        If Visible Then
            For Each c In uiControls
                c.Control_MouseDoubleClick(Me, e)
                If c.Handled Then
                    Handled = True
                    Exit For
                End If
            Next
        End If

        If Bounds.Contains(e.Location) And Visible And Not Handled Then
            RaiseEvent MouseDoubleClick(Me, e)
            Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The own event is raised before the children and whatever Visible or Handled say, so a parent
    ''' and a child under the point can both receive the wheel.
    ''' </summary>
    Public Sub Control_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Handled = False

        If Bounds.Contains(e.Location) Then
            RaiseEvent MouseWheel(Me, e)
        End If

        If Visible Then
            For Each c In uiControls
                c.Control_MouseWheel(Me, e)
                If c.Handled Then
                    Handled = True
                    Exit For
                End If
            Next
        End If

    End Sub

    Public mouseButtonDown As Boolean = False
    Public mouseHover As Boolean = False
    Public Visible As Boolean = True

    Public Sub Control_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Handled = False
        If Visible Then
            For Each c In uiControls
                c.Control_MouseDown(Me, e)
                If c.Handled Then
                    Handled = True
                    Exit For
                End If
            Next

            ' When visible, any press outside this control, or one a child took, clears Focused.
            If Bounds.Contains(e.Location) And Not Handled Then
                RaiseEvent MouseDown(Me, e)
                mouseButtonDown = True
                Focused = True
                Handled = True
            Else
                Focused = False
            End If
        End If
    End Sub

    Public Sub Control_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Handled = False
        If Visible Then
            For Each c In uiControls
                c.Control_MouseUp(Me, e)
                If c.Handled Then
                    Handled = True
                    Exit For
                End If
            Next
        End If
        If Bounds.Contains(e.Location) And Not Handled Then
            ' Parent.PointToScreen turns the control-space point into screen coordinates for the
            ' menu, so Parent must be set.
            If Not IsNothing(contextMenu) And e.Button = Windows.Forms.MouseButtons.Right Then
                contextMenu.Show(Parent.PointToScreen(e.Location))
            End If
            Handled = True
            RaiseEvent MouseUp(Me, e)
            ' mouseButtonDown clears only on an unhandled release inside the bounds; a release
            ' elsewhere leaves it set, and Control_GlobalMouseUp does not touch it.
            mouseButtonDown = False
        End If

    End Sub

    ''' <summary>
    ''' Every child receives the release whether or not a sibling handled it. The event carries the
    ''' original sender, not this control.
    ''' </summary>
    Public Sub Control_GlobalMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Handled = False
        If Visible Then
            For Each c In uiControls
                c.Control_GlobalMouseUp(Me, e)
            Next
        End If
        RaiseEvent GlobalMouseUp(sender, e)
    End Sub

    ''' <summary>
    ''' Each move reaches all visible children with no Handled check, so hover state updates
    ''' everywhere. The parent is invalidated only on enter or leave, not on every move.
    ''' </summary>
    Public Sub Control_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Handled = False
        Dim b As Rectangle = Bounds

        If b.Contains(e.Location) Then
            If Not mouseHover Then
                mouseHover = True
                If Not ClickToFocus Then Focused = True
                Parent.Invalidate()
            End If
            ' While inside, a non-empty tooltip is sent on every move at the cursor point.
            If tooltip.Length > 0 Then Parent.setToolTip(tooltip, e.Location, False)
        ElseIf mouseHover Then
            mouseHover = False
            ' Focus is kept while the button is held, so a drag that leaves the bounds does not
            ' drop focus.
            If Not mouseButtonDown AndAlso Not ClickToFocus Then Focused = False
            Parent.Invalidate()
        End If
        RaiseEvent MouseMove(Me, e)
        If Visible Then
            For Each c In uiControls
                c.Control_MouseMove(sender, e)
            Next
        End If
    End Sub

    Public Sub Control_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Handled = False
        If Visible Then
            For Each c In uiControls
                c.Control_KeyDown(sender, e)
                If c.Handled Then
                    Handled = True
                    Exit For
                End If
            Next
        End If
        ' Key events go to the hovered control, not the focused one.
        If mouseHover And Not Handled Then
            Handled = True
            RaiseEvent KeyDown(Me, e)
        End If
    End Sub

    Public Sub Control_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Handled = False
        If Visible Then
            For Each c In uiControls
                c.Control_KeyUp(sender, e)
                If c.Handled Then
                    Handled = True
                    Exit For
                End If
            Next
        End If
        If mouseHover And Not Handled Then
            Handled = True
            RaiseEvent KeyUp(Me, e)
        End If
    End Sub

    ''' <summary>
    ''' KeyPress follows Focused rather than hover, and reaches every child with no Handled check.
    ''' </summary>
    Public Sub Control_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Handled = False
        If Focused Then
            RaiseEvent KeyPress(Me, e)
        End If

        For Each c In uiControls
            c.Control_KeyPress(sender, e)
        Next
    End Sub

    Public Sub Control_Resize(ByVal sender As Object, ByVal e As System.EventArgs)

        RaiseEvent Resized(sender, e)
        For Each c In uiControls
            c.Control_Resize(sender, e)
        Next
    End Sub

    ''' <summary>
    ''' Callers should call resetDrawn first; otherwise children drawn in an earlier pass are
    ''' skipped.
    ''' </summary>
    Public Overridable Sub draw(ByVal gr As System.Drawing.Graphics)
        _drawn = True
        If Visible Then
            For Each c In uiControls
                If c.Drawn = False And c.Visible = True Then
                    c.draw(gr)
                End If
            Next
        End If
        ' The highlight is drawn after the children so it sits on top of them.
        If BindingHighlightValue > 0 Then DrawHighlight(gr)
    End Sub
    Public uiControls As New List(Of BaseControl)

    Public tooltip As String = ""
    Protected Overridable Sub DrawHighlight(ByVal gr As System.Drawing.Graphics)
        ' Alpha is 255 times BindingHighlightValue rounded by CInt, so 0.5 gives 128. A value
        ' above 1 gives alpha over 255, which Color.FromArgb rejects with an ArgumentException.
        Using br As New SolidBrush(Color.FromArgb(CInt(255 * BindingHighlightValue), uiElements.ControlHighlight.Color)), p As New Pen(br, 3)
            gr.DrawRectangle(p, Bounds)
        End Using
    End Sub

    ''' <summary>
    ''' Clears the drawn flag for the whole subtree so the next draw repaints every visible control.
    ''' </summary>
    Public Sub resetDrawn()
        _drawn = False
        For Each c In uiControls
            c.resetDrawn()
        Next
    End Sub

    ''' <summary>
    ''' Highlighting is switched on for every control, so HighlightChanged repaints through the
    ''' parent.
    ''' </summary>
    Sub New(ByVal owner As Container, path As BindingPath)
        MyBase.New(path)
        Parent = owner
        UseHighlighting = True
    End Sub

    ''' <summary>
    ''' Invalidating the parent schedules a repaint that shows the new highlight strength.
    ''' </summary>
    Private Sub BaseControl_HighlightChanged(ByVal sender As Bindable, ByVal value As Double) Handles Me.HighlightChanged
        Parent.Invalidate()
    End Sub

End Class
