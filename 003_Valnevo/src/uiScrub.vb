' Draws and drives a jog control that springs back to centre. Holding the left button on one side
' of the centre sets a signed step, and a 100 ms timer keeps adding that step to Value. The step
' is drawn as a bar growing out from the middle, and releasing the button anywhere applies the
' value and zeroes the step. The mouse wheel nudges Value with a time-based acceleration. Keypad
' digits build a typed number, which Enter, or losing focus before a redraw, converts to Value in
' the active ValueMode, where Value is read as a fraction scaled by 255, 65535 or 100.
Imports System.Drawing.Drawing2D
Public Class uiScrub
    Inherits uiDoubleValueControl

    Private buttonDown As Boolean

    Public BorderBrush As New SolidBrush(ContentDark.Color)
    Public BackgroundBrush As New SolidBrush(PanelDim.Color)
    Public valueMode As ValueMode = ValueMode.Value_None
    Public Orientation As Windows.Forms.Orientation = Windows.Forms.Orientation.Horizontal
    Public Highlight As Boolean = False
    Public showValueText As Boolean = True
    Private bDragging As Boolean = False
    ''' <summary>
    ''' Signed amount added to Value on each timer tick. It is set from the pointer's distance to
    ''' the centre, kept within plus or minus maxIncrementValue, and reset to 0 when the mouse is
    ''' released.
    ''' </summary>
    Private incrementValue As Double = 0.0
    ''' <summary>
    ''' Step at the control's edge; with the 100 ms tick, holding at full edge moves Value by 1.0
    ''' per second.
    ''' </summary>
    Private maxIncrementValue As Double = 0.1
    Private WithEvents timer As New Timer
    ''' <summary>
    ''' Measures the time since the last wheel notch to pick the wheel step size.
    ''' </summary>
    Private sw As New Stopwatch
    ''' <summary>
    ''' Keypad entry not yet committed; it is shown in place of the value text until typedToValue
    ''' clears it.
    ''' </summary>
    Private typedNum As String = ""

    Public Sub New(ByVal owner As container)
        MyBase.New(owner)
        Me.Bounds = New Rectangle(0, 0, 100, 20)
        Me.Focused = False
        timer.Interval = 100
        ' The timer runs for the life of the control; ticks change nothing while incrementValue is
        ' 0.
        timer.Enabled = True
    End Sub

    Public Overrides Sub draw(ByVal gr As Graphics)
        MyBase.draw(gr)
        Dim rc As Rectangle
        Dim gpBorder As New GraphicsPath
        Dim radius As Integer
        If Orientation = Windows.Forms.Orientation.Horizontal Then
            ' Radius follows the thinner side, capped at 6 and floored at 1, and is passed to
            ' AddArc as the size of each corner's bounding square.
            radius = Bounds.Height / 2
        Else
            radius = Bounds.Width / 2
        End If
        If radius > 6 Then
            radius = 6
        End If
        If Bounds.Height < 1 Then
            Height = 1
        End If
        If Bounds.Width < 1 Then
            Width = 1
        End If
        If radius < 1 Then
            radius = 1
        End If
        Dim sf As New StringFormat
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center
        'Draw background stuff
        gpBorder.AddArc(Bounds.X, Bounds.Y, radius, radius, 180, 90)
        gpBorder.AddArc(Bounds.X + Bounds.Width - radius, Bounds.Y, radius, radius, 270, 90)
        gpBorder.AddArc(Bounds.X + Bounds.Width - radius, Bounds.Y + Bounds.Height - radius, radius, radius, 0, 90)
        gpBorder.AddArc(Bounds.X, Bounds.Y + Bounds.Height - radius, radius, radius, 90, 90)
        gpBorder.AddLine(Bounds.X, Bounds.Y + (Bounds.Height - radius), Bounds.X, CInt(Bounds.Y + (radius / 2)))
        ' Adding the full rectangle means that, under the path's default alternate fill mode, the
        ' area inside both the rounded outline and the rectangle is left unfilled. FillPath
        ' therefore paints only the corner slivers outside the curve, masking the square corners
        ' of the background and bar.
        gpBorder.AddRectangle(Bounds)
        ' The bar grows out from the centre. With Width 100 and incrementValue 0.05 it spans 25 px
        ' right of centre; at -0.05, rc.X moves 25 px left of centre with the same width, so the
        ' bar ends at the midpoint.
        Dim pointValue As Integer = (Bounds.X + Bounds.Width / 2)
        rc = New Rectangle(pointValue, Y, 0, Height)
        If incrementValue > 0 Then
            rc.Width = incrementValue / maxIncrementValue * (Width / 2)
        ElseIf incrementValue < 0 Then
            rc.Width = Math.Abs(incrementValue) / maxIncrementValue * (Width / 2)
            rc.X = pointValue - CInt(Math.Abs(incrementValue) / maxIncrementValue * (Width / 2))
        End If
        Dim fillBrush As SolidBrush
        ' Same rounded outline without the rectangle, used only for stroking the border and
        ' highlight.
        Dim gpFill As New GraphicsPath
        gpFill.AddArc(Bounds.X, Bounds.Y, radius, radius, 180, 90)
        gpFill.AddArc(Bounds.X + Bounds.Width - radius, Bounds.Y, radius, radius, 270, 90)
        gpFill.AddArc(Bounds.X + Bounds.Width - radius, Bounds.Y + Bounds.Height - radius, radius, radius, 0, 90)
        gpFill.AddArc(Bounds.X, Bounds.Y + Bounds.Height - radius, radius, radius, 90, 90)
        gpFill.AddLine(Bounds.X, Bounds.Y + (Bounds.Height - radius), Bounds.X, CInt(Bounds.Y + (radius / 2)))
        If mouseHover Then
            fillBrush = ControlSelect
        Else
            fillBrush = ControlSelectDim
        End If
        gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        gr.FillRectangle(BackgroundBrush, Bounds)
        If Enabled Then gr.FillRectangle(fillBrush, rc)
        ' Painted after the bar so the corner mask also covers any part of the bar beyond the
        ' rounded edge.
        gr.FillPath(BorderBrush, gpBorder)
        Using borderPen As New Pen(ContentDark, 1)
            gr.DrawPath(borderPen, gpFill)
        End Using
        If Highlight Then
            Using highlightPen As New Pen(HoldNormal, 2)
                gr.DrawPath(highlightPen, gpFill)
            End Using
        End If

        Dim _valueMode As ValueMode
        ' A valueMode of Value_None on this control defers to currentValueMode.
        If valueMode = ValueMode.Value_None Then _valueMode = currentValueMode Else _valueMode = valueMode
        Dim valueText As String = ""

        ' Pending digits are committed here once focus has moved away, because no Enter key event
        ' will arrive to do it.
        If Not Focused And typedNum <> "" Then
            typedToValue()
        End If

        If Enabled Then
            If showValueText Then
                Select Case _valueMode
                    Case ValueMode.Value_8bit
                        ' Example: Value 0.5 shows 127 in 8-bit mode, 32767 in 16-bit mode and 50%
                        ' in percent mode.
                        valueText = Math.Floor(Value * 255)
                    Case ValueMode.Value_16bit
                        valueText = Math.Floor(Value * 65535)
                    Case ValueMode.Value_Percent
                        valueText = Math.Floor(Value * 100) & "%"
                End Select
            End If
            ' Typed digits replace the value text even when showValueText is off, so the entry
            ' being built stays visible.
            If typedNum <> "" Then
                valueText = typedNum
            End If
            If mouseHover Then
                gr.DrawString(Name & " " & valueText, uiElements.standardFont, LightText, Bounds, sf)
            Else
                gr.DrawString(Name & " " & valueText, uiElements.standardFont, LightText, Bounds, sf)
            End If
        End If
        gpBorder.Dispose()
        gpFill.Dispose()
        sf.Dispose()
    End Sub

    Private Sub uiFader_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If Bounds.Contains(e.Location) And e.Button = Windows.Forms.MouseButtons.Left Then
            Dim midPoint As Integer = X + Width / 2
            ' Example: with X 0 and Width 100, a click at 75 gives (75 - 50) / 50 * 0.1 = 0.05 per
            ' tick; a larger result clamps to plus or minus 0.1.
            incrementValue = ((e.X - midPoint) / (Width / 2)) * maxIncrementValue
            If incrementValue > maxIncrementValue Then
                incrementValue = maxIncrementValue
            ElseIf incrementValue < -maxIncrementValue Then
                incrementValue = -maxIncrementValue
            End If
            bDragging = True
        End If
    End Sub
    Private Function normalize(ByVal number As Double) As Double
        If number > 1.0 Then
            Return 1.0
        ElseIf number < 0 Then
            Return 0
        Else
            Return number
        End If
    End Function
    Private Sub uiFader_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        If Bounds.Contains(e.Location) Then
            Handled = True
            Const wheelTimeOut As Long = 300

            Dim resetWheelFromZero As Boolean
            ' A gap over 300 ms, or a stopwatch that has not started, takes the fixed 1/65535 step
            ' and restarts timing.
            If sw.ElapsedMilliseconds > wheelTimeOut Then
                resetWheelFromZero = True
            Else
                resetWheelFromZero = False
            End If

            If sw.IsRunning And Not resetWheelFromZero Then
                Dim time As Long = sw.ElapsedMilliseconds
                ' Within the window the step shrinks as the gap grows: a notch 150 ms after the
                ' last gives (1 - 0.5) cubed / 256, about 0.00049, while one at 0 ms gives 1/256.
                Dim increment As Double = 1 - (sw.ElapsedMilliseconds / wheelTimeOut)
                increment = increment * increment * increment
                increment = increment / 256
                If e.Delta < 0 Then
                    Value = Value - increment
                Else
                    Value = Value + increment
                End If
                sw.Restart()
            Else
                If e.Delta < 0 Then
                    Value = Value - (1 / 65535)
                Else
                    Value = Value + (1 / 65535)
                End If
                sw.Reset()
                sw.Start()
            End If
            ' Each wheel notch applies at once, whereas a drag applies only on release.
            ApplyValue()
        End If
    End Sub

    ''' <summary>
    ''' Bound to the global mouse-up so that a release outside the control still stops the drift.
    ''' </summary>
    Private Sub uiFader_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.GlobalMouseUp
        If bDragging Then
            ApplyValue()
        End If
        bDragging = False
        incrementValue = 0
    End Sub
    Private Sub uiFader_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        ' Needs focus and a drag begun inside the control; the pointer may then leave the control,
        ' and beyond the edge the step stays clamped at its limit.
        If Focused And bDragging Then
            If e.Button = Windows.Forms.MouseButtons.Left Then
                Dim midPoint As Integer = X + Width / 2
                incrementValue = ((e.X - midPoint) / (Width / 2)) * maxIncrementValue
                If incrementValue > maxIncrementValue Then
                    incrementValue = maxIncrementValue
                ElseIf incrementValue < -maxIncrementValue Then
                    incrementValue = -maxIncrementValue
                End If
            End If
        End If
    End Sub
    Private Sub uiFader_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Digits, Enter and Backspace are only marked handled here; the edit itself happens on
        ' KeyUp.
        If ((e.KeyCode >= Keys.NumPad0) And (e.KeyCode <= Keys.NumPad9)) Then
            e.Handled = True
        End If
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
        End If
        If e.KeyCode = Keys.Back Then
            e.Handled = True
        End If
    End Sub
    Private Sub uiFader_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If ((e.KeyCode >= Keys.NumPad0) And (e.KeyCode <= Keys.NumPad9)) Then
            ' Digits stop being appended once the entry reaches six characters, counting a leading
            ' minus.
            If typedNum.Length < 6 Then
                ' Keys.NumPad0 has code 96, so NumPad7 gives 7.
                Dim i As Integer = (e.KeyCode - 96) 'Convert to single digit
                typedNum &= i.ToString
            End If
            e.Handled = True
        ElseIf e.KeyCode = Keys.OemMinus Or e.KeyCode = Keys.Subtract Then
            If typedNum.Length = 0 Then
                typedNum = "-"
            Else
                ' Minus toggles the sign: it is removed if present and prepended otherwise, and an
                ' empty entry becomes a lone minus.
                If typedNum(0) = "-"c Then
                    typedNum = typedNum.Replace("-", "")
                Else
                    typedNum = "-" & typedNum
                End If
            End If
        ElseIf e.KeyCode = Keys.Home Then
            ' Home and End jump to 0 and 1 without calling ApplyValue.
            Value = 0
        ElseIf e.KeyCode = Keys.End Then
            Value = 1
        ElseIf e.KeyCode = Keys.Enter Then
            typedToValue()
            e.Handled = True
        ElseIf e.KeyCode = Keys.Back Then
            If typedNum.Length > 1 Then
                typedNum = typedNum.Remove(typedNum.Length - 1, 1)
            Else
                typedNum = ""
            End If
            e.Handled = True
        End If
        ' Invalidating the parent redraws the control so the typed text updates after every key.
        Parent.Invalidate()
    End Sub
    Private Sub typedToValue()
        If typedNum <> "" Then
            Dim mode As ValueMode
            If valueMode = ValueMode.Value_None Then mode = currentValueMode Else mode = valueMode
            Dim typedValue As Double
            ' An entry that fails to parse, such as a lone minus, is dropped without changing
            ' Value. A mode other than the three scaled ones leaves Value unchanged but still
            ' calls ApplyValue.
            If Double.TryParse(typedNum, typedValue) Then
                Select Case mode
                    Case ValueMode.Value_Percent
                        ' Example: typing 128 in 8-bit mode gives 128 / 255, about 0.502.
                        Value = typedValue / 100
                    Case ValueMode.Value_8bit
                        Value = typedValue / 255
                    Case ValueMode.Value_16bit
                        Value = typedValue / 65535
                End Select
                ApplyValue()
            End If
        End If
        ' The entry is cleared in every case so that the next keypress starts fresh.
        typedNum = ""
    End Sub

    Private Sub timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timer.Tick
        ' Only Value changes here; ApplyValue waits for the mouse release.
        If incrementValue <> 0 Then
            Value = Value + incrementValue
        End If
    End Sub


End Class
