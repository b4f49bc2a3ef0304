''' <summary>
''' Base of every docked panel. It owns the panel's owner-drawn elements (uiControls), hands them the
''' panel's mouse and key input, draws them with the panel's own scroll bars and tooltip, redraws
''' live panels on a timer, and saves the part of the show that a panel changes.
''' </summary>
Public Class Container
    Inherits UserControl

    Public Structure nameValuePair
        Public name As String
        Public value As String
    End Structure

    Public Enum PanelTypes
        AudioPlayer
        ColorPicker
        CueControls
        CueEditor
        DMXView
        EffectPanel
        EffectSettings
        GroupsPanel
        Intensity
        Palette
        Positioner
        SecondaryAttributes
        ShowList
        Submasters
        Timeline
    End Enum

    ''' <summary>
    ''' The running show's files, which saveData saves through. The main window sets it once the
    ''' show's FileIO exists; until then saveData saves nothing.
    ''' </summary>
    Public Shared showFiles As FileIO

    Public ContainerType As PanelTypes
    ''' <summary>
    ''' The top-level elements. They get the panel's input in list order, and a mouse press, click,
    ''' release, wheel or key stops at the first element that reports Handled.
    ''' </summary>
    Public uiControls As New List(Of BaseControl)
    ''' <summary>
    ''' Cleared while the panel's window is not the active one; panels then show no context menus.
    ''' </summary>
    Public formActive As Boolean = True
    Public panelMenu As New ContextMenu
    ''' <summary>
    ''' Panels that redraw themselves when their content changes set this; the others are redrawn
    ''' about 30 times a second.
    ''' </summary>
    Public ignoreAutoRedraw As Boolean = False

    Public vScrollBar As New PanelScrollBar(Orientation.Vertical)
    Public hScrollBar As New PanelScrollBar(Orientation.Horizontal)
    ''' <summary>
    ''' Raised when the user moves a scroll bar, with its new position.
    ''' </summary>
    Public Event ScrollChanged(ByVal dir As Orientation, ByVal scrollPos As Integer)

    Private scrollBarPress As Boolean

    Private toolTip As String = ""
    Private toolTipPoint As Point
    Private toolTipEnabled As Boolean
    Private WithEvents toolTipTimer As New Timer

    Private Const frameInterval As Integer = 33
    Private WithEvents redrawTimer As New Timer With {.Interval = frameInterval, .Enabled = True}
    Private paintWatch As New Stopwatch

    ''' <summary>
    ''' One of a panel's two scroll bars. The content is scrollPos pixels further on than it is
    ''' drawn; Max is the end of the content, so scrollPos runs from 0 to Max less the panel's
    ''' length. bounds is where the bar is (empty while it is not enabled), and a panel may give
    ''' the horizontal bar a band to sit in through drawRect.
    ''' </summary>
    Public Class PanelScrollBar
        Public scrollPos As Integer
        Public Max As Integer
        Public enabled As Boolean
        Public bounds As Rectangle
        Public dragging As Boolean
        Public drawRect As Rectangle
        Public ReadOnly direction As Orientation
        Private dragOffset As Integer

        Public Const thickness As Integer = 12
        Public Const margin As Integer = 8

        Public Sub New(ByVal direction As Orientation)
            Me.direction = direction
        End Sub

        ''' <summary>
        ''' The bar's place in a panel of the given client size. The horizontal bar sits 8 px below
        ''' the top of its drawRect, or 20 px above the panel's bottom when it has none.
        ''' </summary>
        Friend Sub layout(ByVal client As Size, ByVal other As PanelScrollBar)
            If Not enabled Then
                bounds = Rectangle.Empty
            ElseIf direction = Orientation.Vertical Then
                Dim bottom As Integer = client.Height - margin
                If other.enabled And other.drawRect.IsEmpty Then bottom -= thickness + margin
                bounds = New Rectangle(client.Width - thickness - margin \ 2, margin, thickness, bottom - margin)
            ElseIf drawRect.IsEmpty Then
                Dim right As Integer = client.Width - margin
                If other.enabled Then right -= thickness + margin
                bounds = New Rectangle(margin, client.Height - thickness - margin, right - margin, thickness)
            Else
                bounds = New Rectangle(drawRect.X + margin, drawRect.Y + margin, drawRect.Width - margin * 2, thickness)
            End If
        End Sub

        Private Function length(ByVal r As Rectangle) As Integer
            Return If(direction = Orientation.Vertical, r.Height, r.Width)
        End Function
        Private Function start(ByVal r As Rectangle) As Integer
            Return If(direction = Orientation.Vertical, r.Y, r.X)
        End Function
        Private Function along(ByVal p As Point) As Integer
            Return If(direction = Orientation.Vertical, p.Y, p.X)
        End Function

        ''' <summary>
        ''' How far the content can scroll when visible pixels of it show at once.
        ''' </summary>
        Friend Function range(ByVal visible As Integer) As Integer
            Return Math.Max(0, Max - visible)
        End Function

        ''' <summary>
        ''' The thumb: as long against the bar as the visible part against the content, at least
        ''' twice the bar's thickness.
        ''' </summary>
        Friend Function thumb(ByVal visible As Integer) As Rectangle
            Dim track As Integer = length(bounds)
            Dim size As Integer = track
            If Max > visible Then size = Math.Min(track, Math.Max(thickness * 2, CInt(track * visible / Max)))
            Dim offset As Integer = 0
            If range(visible) > 0 Then offset = CInt((track - size) * Math.Min(Math.Max(scrollPos, 0), range(visible)) / range(visible))
            If direction = Orientation.Vertical Then
                Return New Rectangle(bounds.X, bounds.Y + offset, bounds.Width, size)
            Else
                Return New Rectangle(bounds.X + offset, bounds.Y, size, bounds.Height)
            End If
        End Function

        ''' <summary>
        ''' A press on the bar starts a drag. A press beside the thumb first centres the thumb on
        ''' the pointer. Returns True when the press was on the bar.
        ''' </summary>
        Friend Function mouseDown(ByVal location As Point, ByVal visible As Integer) As Boolean
            If Not enabled Or Not bounds.Contains(location) Then Return False
            Dim t As Rectangle = thumb(visible)
            dragging = True
            If t.Contains(location) Then
                dragOffset = along(location) - start(t)
            Else
                dragOffset = length(t) \ 2
            End If
            Return True
        End Function

        ''' <summary>
        ''' The scroll position that puts the dragged thumb under the pointer.
        ''' </summary>
        Friend Function dragPosition(ByVal location As Point, ByVal visible As Integer) As Integer
            Dim free As Integer = length(bounds) - length(thumb(visible))
            If free <= 0 Then Return 0
            Dim pos As Integer = CInt((along(location) - dragOffset - start(bounds)) / free * range(visible))
            Return Math.Min(Math.Max(pos, 0), range(visible))
        End Function

        Friend Sub draw(ByVal gr As Graphics, ByVal visible As Integer)
            If Not enabled Or bounds.IsEmpty Then Exit Sub
            addRoundedRectangle(bounds, gr, ContentDark, Shadow)
            addRoundedRectangle(thumb(visible), gr, If(dragging, ControlSelect, ContentLight), Shadow)
        End Sub
    End Class

    Private Function visibleLength(ByVal bar As PanelScrollBar) As Integer
        Return If(bar.direction = Orientation.Vertical, ClientSize.Height, ClientSize.Width)
    End Function

    Private Sub layoutScrollBars()
        vScrollBar.layout(ClientSize, hScrollBar)
        hScrollBar.layout(ClientSize, vScrollBar)
    End Sub

    ''' <summary>
    ''' Moves a bar to pos (kept within its range); a change raises ScrollChanged and redraws.
    ''' </summary>
    Private Sub scrollTo(ByVal bar As PanelScrollBar, ByVal pos As Integer)
        pos = Math.Min(Math.Max(pos, 0), bar.range(visibleLength(bar)))
        If pos <> bar.scrollPos Then
            bar.scrollPos = pos
            RaiseEvent ScrollChanged(bar.direction, pos)
            Invalidate()
        End If
    End Sub

    Protected Sub container_Resize(ByVal sender As Object, ByVal e As EventArgs)
        layoutScrollBars()
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        container_Resize(Me, e)
        MyBase.OnResize(e)
    End Sub

#Region "Input"
    ' The elements get each event before the panel's own handlers, so a panel sees what its
    ' elements did with it.

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        If Not Focused Then Focus()
        layoutScrollBars()
        ' A press on a scroll bar belongs to the bar, and so do its release and click.
        scrollBarPress = vScrollBar.mouseDown(e.Location, visibleLength(vScrollBar)) OrElse hScrollBar.mouseDown(e.Location, visibleLength(hScrollBar))
        If scrollBarPress Then
            ' A press beside the thumb brings the thumb under the pointer.
            For Each bar In {vScrollBar, hScrollBar}
                If bar.dragging AndAlso Not bar.thumb(visibleLength(bar)).Contains(e.Location) Then scrollTo(bar, bar.dragPosition(e.Location, visibleLength(bar)))
            Next
            Invalidate()
        Else
            For Each c In uiControls.ToArray
                c.Control_MouseDown(Me, e)
                If c.Handled Then Exit For
            Next
        End If
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        ' Any movement hides the tip and restarts its wait; the elements and the panel arm it again
        ' through setToolTip.
        If toolTipEnabled Then
            toolTipEnabled = False
            Invalidate()
        End If
        toolTipTimer.Enabled = False
        For Each bar In {vScrollBar, hScrollBar}
            If bar.dragging Then scrollTo(bar, bar.dragPosition(e.Location, visibleLength(bar)))
        Next
        For Each c In uiControls.ToArray
            c.Control_MouseMove(Me, e)
        Next
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        If scrollBarPress Then
            vScrollBar.dragging = False
            hScrollBar.dragging = False
            Invalidate()
        Else
            For Each c In uiControls.ToArray
                c.Control_MouseUp(Me, e)
                If c.Handled Then Exit For
            Next
        End If
        ' Every element hears the release, wherever it is, so a press that began inside one can end
        ' outside it.
        For Each c In uiControls.ToArray
            c.Control_GlobalMouseUp(Me, e)
        Next
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        If Not scrollBarPress Then
            For Each c In uiControls.ToArray
                c.Control_MouseClick(Me, e)
                If c.Handled Then Exit For
            Next
        End If
        MyBase.OnMouseClick(e)
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
        If Not scrollBarPress Then
            For Each c In uiControls.ToArray
                c.Control_MouseDoubleClick(Me, e)
                If c.Handled Then Exit For
            Next
        End If
        MyBase.OnMouseDoubleClick(e)
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        ' One notch of the wheel scrolls 40 px.
        If vScrollBar.enabled Then scrollTo(vScrollBar, vScrollBar.scrollPos - CInt(e.Delta / 120 * 40))
        For Each c In uiControls.ToArray
            c.Control_MouseWheel(Me, e)
            If c.Handled Then Exit For
        Next
        MyBase.OnMouseWheel(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        clearTooltip()
        Invalidate()
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        For Each c In uiControls.ToArray
            c.Control_KeyDown(Me, e)
            If c.Handled Then Exit For
        Next
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
        For Each c In uiControls.ToArray
            c.Control_KeyUp(Me, e)
            If c.Handled Then Exit For
        Next
        MyBase.OnKeyUp(e)
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        For Each c In uiControls.ToArray
            c.Control_KeyPress(Me, e)
        Next
        MyBase.OnKeyPress(e)
    End Sub
#End Region

#Region "Painting"
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' A new frame: every element may be drawn once again.
        For Each c In uiControls
            c.resetDrawn()
        Next
        MyBase.OnPaint(e)
    End Sub

    ''' <summary>
    ''' Draws the visible elements not yet drawn in this frame.
    ''' </summary>
    Public Sub DrawControls(ByVal gr As Graphics)
        For Each c In uiControls.ToArray
            If Not c.Drawn And c.Visible Then c.draw(gr)
        Next
    End Sub

    ''' <summary>
    ''' The last step of a panel's paint: the elements it has not drawn itself, then the scroll
    ''' bars and the tooltip over everything.
    ''' </summary>
    Protected Sub container_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        DrawControls(e.Graphics)

        layoutScrollBars()
        vScrollBar.draw(e.Graphics, visibleLength(vScrollBar))
        hScrollBar.draw(e.Graphics, visibleLength(hScrollBar))

        If toolTipEnabled And toolTip <> "" Then
            Dim size As SizeF = e.Graphics.MeasureString(toolTip, standardFont)
            Dim rec As New Rectangle(New Point(toolTipPoint.X + 10, toolTipPoint.Y + 15), New Size(CInt(size.Width + 10), CInt(size.Height + 6)))
            If rec.Right > ClientSize.Width - 5 Then rec.X = ClientSize.Width - rec.Width - 5
            If rec.Bottom > ClientSize.Height - 5 Then rec.Y = ClientSize.Height - rec.Height - 5
            Dim format As New StringFormat
            format.Alignment = StringAlignment.Near
            format.LineAlignment = StringAlignment.Center
            addRoundedRectangle(rec, e.Graphics, New SolidBrush(Color.FromArgb(200, Color.Black)), Shadow)
            e.Graphics.DrawString(toolTip, standardFont, LightText, New Rectangle(rec.X + 5, rec.Y, rec.Width - 5, rec.Height), format)
        End If
    End Sub

    Private Sub redrawTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles redrawTimer.Tick
        If Not ignoreAutoRedraw And Visible Then Invalidate()
    End Sub

    ''' <summary>
    ''' startPaintTimer and stopPaintTimer time a panel's paint. A frame that takes longer than
    ''' half the redraw interval stretches the interval, so a slow panel leaves time for input.
    ''' </summary>
    Public Sub startPaintTimer()
        paintWatch.Restart()
    End Sub

    Public Sub stopPaintTimer()
        paintWatch.Stop()
        redrawTimer.Interval = Math.Max(frameInterval, CInt(paintWatch.ElapsedMilliseconds) * 2)
    End Sub
#End Region

#Region "Tooltip"
    ''' <summary>
    ''' Shows text beside location once the pointer rests, or at the next paint with force.
    ''' </summary>
    Public Sub setToolTip(ByVal text As String, ByVal location As Point, Optional ByVal force As Boolean = False)
        toolTip = text
        toolTipPoint = location
        If force Then
            toolTipEnabled = True
        Else
            toolTipTimer.Enabled = True
        End If
    End Sub

    Public Sub clearTooltip()
        toolTipEnabled = False
        toolTipTimer.Enabled = False
    End Sub

    Private Sub toolTipTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles toolTipTimer.Tick
        toolTipEnabled = True
        toolTipTimer.Enabled = False
        Invalidate()
    End Sub
#End Region

    ''' <summary>
    ''' The elements ask for repaints from timer, worker and MIDI threads (a binding's highlight, a
    ''' fade, a gated value); the window's thread does the repaint.
    ''' </summary>
    Public Overloads Sub Invalidate()
        If Not InvokeRequired Then
            MyBase.Invalidate()
        ElseIf IsHandleCreated Then
            BeginInvoke(New MethodInvoker(Sub() MyBase.Invalidate()))
        End If
    End Sub

    Public Overloads Sub Invalidate(ByVal rc As Rectangle)
        If Not InvokeRequired Then
            MyBase.Invalidate(rc)
        ElseIf IsHandleCreated Then
            BeginInvoke(New MethodInvoker(Sub() MyBase.Invalidate(rc)))
        End If
    End Sub

    Private Sub container_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        redrawTimer.Dispose()
        toolTipTimer.Dispose()
    End Sub

    ''' <summary>
    ''' Saves the part of the show named by type through the running show's files, as one undo step
    ''' with this description.
    ''' </summary>
    Public Sub saveData(ByVal description As String, ByVal type As FileIO.saveType)
        If IsNothing(showFiles) Then Exit Sub
        showFiles.save(type = FileIO.saveType.cue, type = FileIO.saveType.group, type = FileIO.saveType.audio, type = FileIO.saveType.palette, type = FileIO.saveType.ui, description)
    End Sub

    ''' <summary>
    ''' The panel's settings for the saved interface layout; a panel with none saves an empty list.
    ''' </summary>
    Public Overridable Function getState() As List(Of nameValuePair)
        Return New List(Of nameValuePair)
    End Function

    Public Overridable Sub setState(ByVal state As List(Of nameValuePair))
    End Sub

End Class
