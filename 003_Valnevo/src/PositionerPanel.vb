''' <summary>
''' Provides a two-axis control whose pointer holds X and Y in 0..65535, driven by mouse clicks and
''' drags, the wheel, keys and two value bindings. The outer strips, each the border fraction of the
''' panel, are drag tracks: pressing in the left or right strip locks the drag to Y, pressing in the
''' top or bottom strip locks it to X, and MouseUp clears the lock. Mouse, wheel and binding value
''' changes all go through outputValue, which raises positionChanged and pushes a normalized 0..1
''' value into the matching binding. setPosition instead updates without that event, so the key and
''' binding-action handlers raise it themselves. Paint maps the stored point back to pixels with the
''' same inner-area scaling the mouse handlers use.
''' </summary>
Public Class PositionerPanel : Inherits Container

    ''' <summary>
    ''' Both coordinates live in 0..65535; pixel positions are derived from them on every paint, so
    ''' resizing never changes the value.
    ''' </summary>
    Dim selectedPoint As New Point(32768, 32768) 'The point selected on the panel
    Dim bgColor As Color = uiElements.PanelDim.Color
    Dim centerColor As Color = uiElements.PanelDim.Color
    Dim trackColor As Color = uiElements.PanelLight.Color
    Dim highlightPen As Pen = Pens.WhiteSmoke
    Dim shadowPen As Pen = Pens.DimGray
    Dim previousSize As Size = New Size(1, 1)
    ''' <summary>
    ''' On a 500-pixel-wide panel this is 30 pixels per side, leaving a 440-pixel inner area that
    ''' spans the full 0..65535 range.
    ''' </summary>
    Dim border As Double = 0.06 'Distance from borders that are dragable (% of total size)
    Dim drawMargin As Integer = 3
    ''' <summary>
    ''' Set when a press lands in the left or right strip: only Y follows the mouse until MouseUp.
    ''' </summary>
    Dim borderDragY As Boolean
    ''' <summary>
    ''' Set when a press lands in the top or bottom strip: only X follows the mouse until MouseUp.
    ''' </summary>
    Dim borderDragX As Boolean
    ''' <summary>
    ''' With Ctrl held, movement is applied relative to finePoint, the last cursor position, instead
    ''' of mapping the cursor directly.
    ''' </summary>
    Dim fine As Boolean
    Dim finePoint As Point
    Dim lastPos As Point
    Dim bindingPath As New BindingPath("Positioner Panel")
    ''' <summary>
    ''' Each binding carries its axis as a fraction 0..1 of the 65535 range.
    ''' </summary>
    Private WithEvents xBinding As New ValueBindable(bindingPath.Append("X Axis"))
    Private WithEvents yBinding As New ValueBindable(bindingPath.Append("Y Axis"))

    Public Enum axis As Integer
        XY = 0
        X = 1
        Y = 2
    End Enum

    Public Event positionChanged(ByVal x As Integer, ByVal y As Integer, ByVal affectedAxis As axis)
    Public Event releaseAttribute(ByVal attr As Integer)
    Dim toolTips As New ToolTip
    Dim selectedGroups As List(Of Group)
    ''' <summary>
    ''' Times the gap between wheel notches so fast scrolling takes larger steps.
    ''' </summary>
    Dim sw As New System.Diagnostics.Stopwatch
    Sub New(ByVal selected As List(Of Group))

        ' This call is required by the designer.
        InitializeComponent()

        containerType = PanelTypes.Positioner
        ' Add any initialization after the InitializeComponent() call.
        SetStyle(ControlStyles.ResizeRedraw, True)
        ' Double buffering with all painting in WM_PAINT keeps the full-panel redraw from
        ' flickering during drags.
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        toolTips.UseFading = False
        ' The list is held by reference, so groups the caller adds or removes later are seen by
        ' Paint and the R key.
        selectedGroups = selected

        Me.ignoreAutoRedraw = True

    End Sub

    ''' <summary>
    ''' Updates the point and both bindings without going through outputValue, so positionChanged is
    ''' not raised here.
    ''' </summary>
    Public Sub setPosition(ByVal x As Integer, ByVal y As Integer)
        selectedPoint.X = x
        selectedPoint.Y = y
        xBinding.SetValueSilently(x / 65535)
        yBinding.SetValueSilently(y / 65535)
        Invalidate()
    End Sub
    Private Sub positioner_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

    End Sub
    Private Sub positioner_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Home recenters both axes at 32767 and reports them together as XY.
        If e.KeyCode = Keys.Home Then

            setPosition(32767, 32767)
            RaiseEvent positionChanged(32767, 32767, axis.XY)
            Invalidate()


        ElseIf e.KeyCode = Keys.R Then
            ' R releases the Pan and Tilt attributes and recenters, only when groups are selected;
            ' no positionChanged is raised for the recentering.
            If selectedGroups.Count > 0 Then
                RaiseEvent releaseAttribute(AttributeRegistry.getIndex("Pan"))
                RaiseEvent releaseAttribute(AttributeRegistry.getIndex("Tilt"))
                setPosition(32767, 32767)
            End If
            e.Handled = True
        End If
    End Sub
    Private Sub positioner_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' With Ctrl held the press only anchors the fine-drag origin.
            fine = My.Computer.Keyboard.CtrlKeyDown
            If fine Then
                finePoint = e.Location
            Else
                ' Pixels per value unit over the inner area, e.g. (500 × 0.88) / 65535 ≈ 0.0067 on
                ' a 500-pixel width.
                Dim xPP As Double = Me.Width * (1 - (border * 2)) / 65535
                Dim yPP As Double = Me.Height * (1 - (border * 2)) / 65535


                ' Inside the band the click maps directly: x = 140 on that panel gives (140 - 30)
                ' / 0.0067 ≈ 16384. Outside it the press is in a side strip and locks the drag to
                ' Y.
                If e.X > Me.Width * border And e.X < Me.Width * (1 - border) Then
                    selectedPoint.X = removeBorder(e.X, Orientation.Horizontal) / xPP
                Else
                    borderDragY = True
                End If

                ' A press in the top or bottom strip locks the drag to X.
                If e.Y > Me.Height * border And e.Y < Me.Height * (1 - border) Then
                    selectedPoint.Y = removeBorder(e.Y, Orientation.Vertical) / yPP
                Else
                    borderDragX = True
                End If

                Invalidate()

            End If

            ' A corner press sets both flags; borderDragY is tested first, so it acts as a Y-only
            ' drag. A fine-mode press sets neither flag and reports both axes unchanged.
            If borderDragY Then
                outputValue(axis.Y)
            ElseIf borderDragX Then
                outputValue(axis.X)
            Else
                outputValue(axis.XY)
            End If
            Invalidate()

        End If
    End Sub
    ''' <summary>
    ''' Converts a cursor coordinate into an offset from the inner area's left or top edge, rounding
    ''' the Double result into an Integer.
    ''' </summary>
    Private Function removeBorder(ByVal pt As Integer, ByVal o As Orientation) As Integer

        Dim retVal As Integer

        If o = Windows.Forms.Orientation.Horizontal Then

            retVal = pt - (Me.Width * border)

        Else

            retVal = pt - (Me.Height * border)

        End If

        Return retVal

    End Function
    Private Sub positioner_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' Fine mode is re-read on every move so Ctrl can be pressed or released mid-drag;
            ' finePoint is updated in both branches so switching modes does not jump.
            If My.Computer.Keyboard.CtrlKeyDown Then
                fine = True
            Else
                fine = False
            End If

            Dim xPP As Double = Me.Width * (1 - (border * 2)) / 65535
            Dim yPP As Double = Me.Height * (1 - (border * 2)) / 65535

            ' X is left alone during a Y-only drag started in a side strip.
            If Not borderDragY Then
                If e.X > Me.Width * border And e.X < Me.Width * (1 - border) Then
                    ' Moving 10 pixels right adds 20 units here, against about 1490 units in
                    ' normal mode on a 440-pixel inner area.
                    If fine Then
                        ' In fine mode the offset from the anchor is doubled and added to the
                        ' current value instead of mapping the cursor position directly; the
                        ' anchor then moves to the cursor.
                        selectedPoint.X = Math.Max(0, Math.Min(65535, selectedPoint.X + (e.X - finePoint.X) * 2))
                        finePoint.X = e.X
                    Else
                        selectedPoint.X = removeBorder(e.X, Orientation.Horizontal) / xPP
                        finePoint.X = e.X
                    End If

                ElseIf Not fine Then
                    If e.X <= Me.Width * border Then
                        selectedPoint.X = 0
                    Else
                        selectedPoint.X = 65535
                    End If
                End If
            End If

            ' Y mirrors the X logic and is left alone during an X-only drag.
            If Not borderDragX Then
                If e.Y > Me.Height * border And e.Y < Me.Height * (1 - border) Then
                    If fine Then
                        selectedPoint.Y = Math.Max(0, Math.Min(65535, selectedPoint.Y + (e.Y - finePoint.Y) * 2))
                        finePoint.Y = e.Y
                    Else
                        selectedPoint.Y = removeBorder(e.Y, Orientation.Vertical) / yPP
                        finePoint.Y = e.Y
                    End If

                ElseIf Not fine Then
                    If e.Y <= Me.Height * border Then
                        selectedPoint.Y = 0
                    Else
                        selectedPoint.Y = 65535
                    End If

                End If
            End If

            ' Same axis precedence as MouseDown, so a corner-started drag is reported as Y only.
            If borderDragY Then
                outputValue(axis.Y)
            ElseIf borderDragX Then
                outputValue(axis.X)
            Else
                outputValue(axis.XY)
            End If


        End If
        ' Runs on every move, with or without a button, so hovering shows the current value.
        updateTooltip(e)
    End Sub
    Private Sub updateTooltip(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Percent and 8-bit readouts floor their results: 32768 shows as 50% and as 128.
        Select Case currentValueMode
            Case ValueMode.Value_Percent
                setToolTip("X:" & Math.Floor((selectedPoint.X / 65535) * 100) & "%" & vbCrLf & _
                           "Y:" & Math.Floor((selectedPoint.Y / 65535) * 100) & "%", e.Location, True)

            Case ValueMode.Value_8_Bit
                setToolTip("X:" & Math.Floor(selectedPoint.X / 256) & vbCrLf & _
                           "Y:" & Math.Floor(selectedPoint.Y / 256), e.Location, True)

            Case ValueMode.Value_16_Bit
                setToolTip("X:" & selectedPoint.X.ToString & vbCrLf & _
                           "Y:" & selectedPoint.Y.ToString, e.Location, True)
        End Select
    End Sub
    ''' <summary>
    ''' Ends any strip lock; fine is not cleared because the next press and each move recompute it.
    ''' </summary>
    Private Sub positioner_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        borderDragY = False
        borderDragX = False
    End Sub
    ''' <summary>
    ''' Raises positionChanged with both coordinates and pushes only the affected axes into their
    ''' bindings as fractions, e.g. 16384 becomes 0.25.
    ''' </summary>
    Private Sub outputValue(ByVal affectedAxis As axis)
        RaiseEvent positionChanged(selectedPoint.X, selectedPoint.Y, affectedAxis)

        If affectedAxis = axis.X Or affectedAxis = axis.XY Then
            xBinding.SetBindableProperty("Value", selectedPoint.X / 65535)
        End If
        If affectedAxis = axis.Y Or affectedAxis = axis.XY Then
            yBinding.SetBindableProperty("Value", selectedPoint.Y / 65535)
        End If

    End Sub

    Private Sub positioner_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        ' Inside the horizontal band the wheel moves Y, or X with Shift; in the left and right
        ' strips it always moves Y.
        If e.X > Me.Width * border And e.X < Me.Width * (1 - border) Then

            Dim ignorePause As Boolean

            ' A notch more than 300 ms after the previous one counts as a fresh start and moves a
            ' single unit.
            If sw.ElapsedMilliseconds > 300 Then
                ignorePause = True
            Else
                ignorePause = False
            End If

            If sw.IsRunning And Not ignorePause Then
                Dim time As Double = sw.ElapsedMilliseconds
                ' The step shrinks cubically with the gap: 100 ms gives (1 - 1/3)^3 × 256 ≈ 76
                ' units, 0 ms gives 256, and gaps near 300 ms bottom out at 1.
                Dim dist As Double = 1 - (sw.ElapsedMilliseconds / 300)
                dist = dist * dist * dist * 256

                If dist < 1 Then dist = 1

                If My.Computer.Keyboard.ShiftKeyDown Then
                    If e.Delta > 0 Then
                        selectedPoint.X += CInt(dist)
                    Else
                        selectedPoint.X -= CInt(dist)
                    End If

                    If selectedPoint.X > 65535 Then selectedPoint.X = 65535
                    If selectedPoint.X < 0 Then selectedPoint.X = 0
                    outputValue(axis.X)
                Else
                    If e.Delta > 0 Then
                        ' Wheel up decreases Y, which moves the pointer up because Y grows
                        ' downward on screen.
                        selectedPoint.Y -= CInt(dist)
                    Else
                        selectedPoint.Y += CInt(dist)
                    End If

                    If selectedPoint.Y > 65535 Then selectedPoint.Y = 65535
                    If selectedPoint.Y < 0 Then selectedPoint.Y = 0
                    outputValue(axis.Y)
                End If
                ' The next gap is measured from this notch, so continued rapid scrolling keeps the
                ' large steps.
                sw.Restart()
            Else
                If e.Delta > 0 Then

                    If My.Computer.Keyboard.ShiftKeyDown Then
                        selectedPoint.X += 1
                    Else
                        selectedPoint.Y += 1
                    End If


                Else

                    If My.Computer.Keyboard.ShiftKeyDown Then
                        selectedPoint.X -= 1
                    Else
                        selectedPoint.Y -= 1
                    End If
                End If
                If My.Computer.Keyboard.ShiftKeyDown Then
                    outputValue(axis.X)
                Else
                    outputValue(axis.Y)
                End If
                ' The first notch after a pause starts the clock for measuring the next gap.
                sw.Reset()
                sw.Start()
            End If

        Else
            Dim ignorePause As Boolean

            If sw.ElapsedMilliseconds > 300 Then
                ignorePause = True
            Else
                ignorePause = False
            End If

            ' Same acceleration as above, applied to Y only because the cursor is in a side strip.
            If sw.IsRunning And Not ignorePause Then
                Dim time As Double = sw.ElapsedMilliseconds
                Dim dist As Double = 1 - (sw.ElapsedMilliseconds / 300)
                dist = dist * dist * dist * 256

                If dist < 1 Then dist = 1

                If e.Delta > 0 Then
                    selectedPoint.Y -= CInt(dist)
                Else
                    selectedPoint.Y += CInt(dist)
                End If

                If selectedPoint.Y > 65535 Then selectedPoint.Y = 65535
                If selectedPoint.Y < 0 Then selectedPoint.Y = 0
                outputValue(axis.Y)
                sw.Restart()
            Else
                If e.Delta > 0 Then
                    selectedPoint.Y -= 1
                Else
                    selectedPoint.Y += 1
                End If

                outputValue(axis.Y)
                sw.Reset()
                sw.Start()
            End If
        End If

        ' Repaint and refresh the readout after any wheel step.
        Invalidate()
        updateTooltip(e)
    End Sub

    Private Sub positioner_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' Scales the value into the inner area with the same factor as the mouse handlers, then
        ' offsets by the border so 0 lands on the near inner edge and 65535 on the far one.
        Dim pointer As New Point(selectedPoint.X * ((Me.Width - (Me.Width * (border * 2))) / 65535), _
                                     selectedPoint.Y * ((Me.Height - (Me.Height * (border * 2))) / 65535))
        pointer.Offset(New Point(Me.Width * border, Me.Height * border))

        e.Graphics.FillRectangle(New SolidBrush(bgColor), _
                                 New Rectangle(0, 0, Me.Width, Me.Height))

        ' xTrack is the left strip, yTrack the right, yHighlight the top and xHighlight the
        ' bottom; the center rectangle fills the space between them.
        Dim xTrack As New Rectangle(0, Me.Height * border, Me.Width * border, Me.Height * (1 - (border * 2)))
        Dim yTrack As New Rectangle(Me.Width * (1 - border), xTrack.Y, xTrack.Width, xTrack.Height)
        Dim yHighlight As New Rectangle(Me.Width * border, 0, Me.Width * (1 - (border * 2)), Me.Height * border)
        Dim xHighlight As New Rectangle(Me.Width * border, Me.Height * (1 - border), Me.Width * (1 - (border * 2)), Me.Height * border)

        e.Graphics.FillRectangle(New SolidBrush(centerColor),
                                 New Rectangle(xTrack.Right, yHighlight.Bottom, yHighlight.Width, xTrack.Height))

        e.Graphics.FillRectangle(New SolidBrush(trackColor), xTrack)
        e.Graphics.FillRectangle(New SolidBrush(trackColor), yTrack)
        e.Graphics.FillRectangle(New SolidBrush(trackColor), yHighlight)
        e.Graphics.FillRectangle(New SolidBrush(trackColor), xHighlight)

        'draw group overrides
        If Not IsNothing(selectedGroups) Then
            ' Outlines the center area when any selected group tracks a Pan or Tilt override; the
            ' same rectangle is drawn again for each matching group.
            For i As Integer = 0 To selectedGroups.Count - 1
                If selectedGroups(i).getOverrideData.getAttribute(AttributeRegistry.getIndex("Pan")).track _
                    Or selectedGroups(i).getOverrideData.getAttribute(AttributeRegistry.getIndex("Tilt")).track Then
                    e.Graphics.DrawRectangle(New Pen(UIElements.HoldNormal, 2), _
                                             New Rectangle(xTrack.Right, yHighlight.Bottom, yHighlight.Width - 1, xTrack.Height - 1))
                End If
            Next
        End If

        e.Graphics.DrawLine(New Pen(uiElements.ControlNormal.color, 1), _
                            pointer.X, 0, _
                            pointer.X, Me.Height)
        e.Graphics.DrawLine(New Pen(uiElements.ControlNormal.color, 1), _
                            0, pointer.Y, _
                            Me.Width, pointer.Y)

        ' The arrow half-size is half the horizontal border width and is used for all four arrows.
        Dim Arrow As Integer = (Me.Width * border) / 2

        ' Alpha is 255 × BindingHighlightValue, so the value must stay within 0..1 for
        ' Color.FromArgb to accept it.
        If xBinding.BindingHighlightValue > 0 Then
            Dim hlpen As New Pen(New SolidBrush(Color.FromArgb(255 * xBinding.BindingHighlightValue, UIElements.ControlHighlight.Color)), 3)
            e.Graphics.DrawLine(hlpen, pointer.X, 0, pointer.X, Me.Height)

        End If

        If yBinding.BindingHighlightValue > 0 Then

            Dim hlpen As New Pen(New SolidBrush(Color.FromArgb(255 * yBinding.BindingHighlightValue, UIElements.ControlHighlight.Color)), 3)

            e.Graphics.DrawLine(hlpen, 0, pointer.Y, Me.Width, pointer.Y)

        End If

        ' Four triangles sit in the strips and point at the pointer's row and column.
        e.Graphics.FillPolygon(UIElements.ControlNormal, New Point() {New Point(xTrack.Right, pointer.Y), New Point(0, pointer.Y - Arrow), New Point(0, pointer.Y + Arrow)})
        e.Graphics.FillPolygon(UIElements.ControlNormal, New Point() {New Point(yTrack.Left, pointer.Y), New Point(Me.Width, pointer.Y - Arrow), New Point(Me.Width, pointer.Y + Arrow)})
        e.Graphics.FillPolygon(UIElements.ControlNormal, New Point() {New Point(pointer.X, yHighlight.Bottom), New Point(pointer.X - Arrow, 0), New Point(pointer.X + Arrow, 0)})
        e.Graphics.FillPolygon(UIElements.ControlNormal, New Point() {New Point(pointer.X, xHighlight.Top), New Point(pointer.X - Arrow, Me.Height), New Point(pointer.X + Arrow, Me.Height)})

        ' Container painting runs last, so anything it draws lands over the positioner graphics.
        container_Paint(sender, e)

    End Sub

    Private Sub positioner_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Invalidate()
    End Sub

#Region "Bindings"
    ''' <summary>
    ''' An incoming 0..1 value is scaled to 0..65535, e.g. 0.5 gives 32767.5, stored as 32768, then
    ''' reported as an X-only change.
    ''' </summary>
    Private Sub xBinding_ValueChanged(sender As Object, value As Double) Handles xBinding.ValueChanged
        selectedPoint.X = value * 65535
        outputValue(axis.X)
        Invalidate()
    End Sub

    Private Sub yBinding_ValueChanged(sender As Object, value As Double) Handles yBinding.ValueChanged
        selectedPoint.Y = value * 65535
        outputValue(axis.Y)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Binding action A recenters X only, keeps Y, and reports it as an X change.
    ''' </summary>
    Private Sub xBinding_BindingTriggerA(sender As Object, value As Double) Handles xBinding.BindingActionA
        setPosition(32767, selectedPoint.Y)
        RaiseEvent positionChanged(32767, selectedPoint.Y, axis.X)
    End Sub

    Private Sub yBinding_BindingTriggerA(sender As Object, value As Double) Handles yBinding.BindingActionA
        setPosition(selectedPoint.X, 32767)
        RaiseEvent positionChanged(selectedPoint.X, 32767, axis.Y)
    End Sub

    ''' <summary>
    ''' Repaint so the highlight line follows the binding's current highlight value.
    ''' </summary>
    Private Sub xBinding_HighlightChanged(sender As Bindable, value As Double) Handles xBinding.HighlightChanged
        Invalidate()
    End Sub

    Private Sub yBinding_HighlightChanged(sender As Bindable, value As Double) Handles yBinding.HighlightChanged
        Invalidate()
    End Sub
#End Region


End Class
