' Changes a value by rate rather than by position: a left-button press left or right of centre
' sets a signed step that a 100 ms timer adds to Value until the mouse is released anywhere, and
' ValueApplied is then raised. The mouse wheel nudges the value by a step that depends on the time
' since the previous wheel event. Numpad digits typed while focused are buffered and committed, in
' the unit of the active value mode, on Enter or on the first repaint after focus is lost. Drawing
' shows the rate as a bar from the centre and the value as 16-bit, 8-bit or percent text.
Imports System.Drawing

Public Class ScrubControl
    Inherits DoubleValueControl

    Private buttonDown As Boolean

    Public BorderBrush As New SolidBrush(uiElements.ContentDark.Color)
    Public BackgroundBrush As New SolidBrush(uiElements.PanelDim.Color)
    Public valueMode As uiElements.ValueMode = uiElements.ValueMode.Value_None

    Public Orientation As System.Windows.Forms.Orientation = System.Windows.Forms.Orientation.Horizontal
    Public Highlight As Boolean = False
    Public showValueText As Boolean = True
    Private bDragging As Boolean = False
    ''' <summary>
    ''' Signed step added on each timer tick; 0 means no drag is active and no bar is drawn.
    ''' </summary>
    Private incrementValue As Double = 0
    ''' <summary>
    ''' Largest step size, reached at either end of the control.
    ''' </summary>
    Private maxIncrementValue As Double = 0.1
    Private WithEvents timer As New System.Windows.Forms.Timer
    Private sw As New Stopwatch
    ''' <summary>
    ''' Numpad digits with an optional leading minus that are not yet committed.
    ''' </summary>
    Private typedNum As String = ""

    Public Sub New(owner As Container, path As BindingPath)
        MyBase.New(owner, path)

        Me.Bounds = New Rectangle(0, 0, 100, 20)
        Me.Focused = False

        ' The timer runs for the control's whole life; timer_Tick does nothing while
        ' incrementValue is 0.
        timer.Interval = 100
        timer.Enabled = True
    End Sub

    Public Overrides Sub draw(gr As Drawing.Graphics)
        MyBase.draw(gr)
        Dim p As New Drawing2D.GraphicsPath()
        Dim radius As Integer

        If Me.Orientation = System.Windows.Forms.Orientation.Horizontal Then
            ' The Integer assignment rounds, and the result is then kept within 1 to 6; with the
            ' default 100 by 20 bounds, 10 is capped to 6.
            radius = Bounds.Height / 2
        Else
            radius = Bounds.Width / 2
        End If

        If radius > 6 Then radius = 6
        If Me.Bounds.Height < 1 Then Me.Height = 1
        If Me.Bounds.Width < 1 Then Me.Width = 1
        If radius < 1 Then radius = 1

        Dim format As New StringFormat()

        format.Alignment = StringAlignment.Center
        format.LineAlignment = StringAlignment.Center

        p.AddArc(Bounds.X, Bounds.Y, radius, radius, 180, 90)
        p.AddArc(Bounds.X + Bounds.Width - radius, Bounds.Y, radius, radius, 270, 90)
        p.AddArc(Bounds.X + Bounds.Width - radius, Bounds.Y + Bounds.Height - radius, radius, radius, 0, 90)
        p.AddArc(Bounds.X, Bounds.Y + Bounds.Height - radius, radius, radius, 90, 90)
        p.AddLine(Bounds.X, Bounds.Y + Bounds.Height - radius, Bounds.X, CInt(Bounds.Y + (radius / 2)))

        ' Adding the full rectangle to the rounded outline makes the path's default alternate fill
        ' cover only the corner slivers between the two, so filling p with BorderBrush masks the
        ' square corners of the background and bar.
        p.AddRectangle(Bounds)

        'overlay=========================================
        Dim xMid As Integer = Bounds.X + (Bounds.Width / 2)

        ' The bar starts at the centre and grows toward the pressed side: with width 100 and a
        ' step of 0.05 it is 0.05 / 0.1 × 50 = 25 pixels wide, and for -0.05 it starts 25 pixels
        ' left of centre.
        Dim mRect As New Rectangle(xMid, Me.Y, 0, Me.Height)
        If incrementValue > 0 Then
            mRect.Width = ((incrementValue / maxIncrementValue) * (Me.Width / 2))
        ElseIf incrementValue < 0 Then
            mRect.Width = ((Math.Abs(incrementValue) / maxIncrementValue) * (Me.Width / 2))
            mRect.X = xMid - CInt((Math.Abs(incrementValue) / maxIncrementValue) * (Me.Width / 2))
        End If

        Dim hp As New Drawing2D.GraphicsPath()

        'make highlight gp
        hp.AddArc(Bounds.X, Bounds.Y, radius, radius, 180, 90)
        hp.AddArc(Bounds.X + Bounds.Width - radius, Bounds.Y, radius, radius, 270, 90)
        hp.AddArc(Bounds.X + Bounds.Width - radius, Bounds.Y + Bounds.Height - radius, radius, radius, 0, 90)
        hp.AddArc(Bounds.X, Bounds.Y + Bounds.Height - radius, radius, radius, 90, 90)
        hp.AddLine(Bounds.X, Bounds.Y + Bounds.Height - radius, Bounds.X, CInt(Bounds.Y + (radius / 2)))

        Dim c As SolidBrush

        If mouseHover Then c = uiElements.ControlSelect Else c = uiElements.ControlSelectDim

        'background
        gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        gr.FillRectangle(Me.BackgroundBrush, Bounds)
        If Enabled Then gr.FillRectangle(c, mRect)
        gr.FillPath(Me.BorderBrush, p)
        Using borderPen As New System.Drawing.Pen(uiElements.ContentDark, 1)
            gr.DrawPath(borderPen, hp)
        End Using

        If Highlight Then
            Using highlightPen As New System.Drawing.Pen(uiElements.HoldNormal, 2)
                gr.DrawPath(highlightPen, hp)
            End Using
        End If

        Dim mode As uiElements.ValueMode

        ' Value_None means follow the shared uiElements.currentValueMode.
        If Me.valueMode = uiElements.ValueMode.Value_None Then mode = uiElements.currentValueMode Else mode = Me.valueMode

        Dim s As String = ""
        ' Typed digits left behind when focus moves away are committed on the next repaint.
        If Focused = False And typedNum <> "" Then
            typedToValue()
        End If

        If Enabled Then
            If showValueText Then
                ' Text is floored, so 0.5 shows as 32767, 127 or 50%; any other mode shows only
                ' the name.
                Select Case mode
                    Case uiElements.ValueMode.Value_16_Bit
                        s = Math.Floor(Value * 65535)
                    Case uiElements.ValueMode.Value_8_Bit
                        s = Math.Floor(Value * 255)
                    Case uiElements.ValueMode.Value_Percent
                        s = CStr(Math.Floor(Value * 100)) & "%"
                End Select
            End If

            If typedNum <> "" Then
                s = typedNum
            End If

            Using textFont As New System.Drawing.Font("Arial", 8)
                If Not mouseHover Then
                    gr.DrawString(Me.Name & " " & s, textFont, uiElements.LightText, Me.Bounds, format)
                Else
                    gr.DrawString(Me.Name & " " & s, textFont, uiElements.LightText, Me.Bounds, format)
                End If
            End Using
        End If
        p.Dispose()
        hp.Dispose()
        format.Dispose()
    End Sub

    Private Sub uiFader_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If Bounds.Contains(e.Location) And e.Button = System.Windows.Forms.MouseButtons.Left Then
            Dim xMid As Integer = X + Width / 2

            ' The step is the signed offset from the centre as a fraction of half the width,
            ' scaled by maxIncrementValue: with X 0 and width 100, a press at 75 gives 25 / 50 ×
            ' 0.1 = 0.05 per tick, about 0.5 per second.
            incrementValue = ((e.X - xMid) / (Width / 2)) * maxIncrementValue

            If incrementValue > maxIncrementValue Then
                incrementValue = maxIncrementValue
            ElseIf incrementValue < -maxIncrementValue Then
                incrementValue = -maxIncrementValue
            End If

            bDragging = True
        End If
    End Sub

    Private Function normalize(value As Double) As Double
        If value > 1 Then
            Return 1
        ElseIf value < 0 Then
            Return 0
        Else
            Return value
        End If
    End Function

    Private Sub uiFader_MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        If Bounds.Contains(e.Location) Then
            Handled = True

            Dim quickWheel As Boolean
            ' quickWheel is true when more than 300 ms have passed, which sends control to the
            ' single-unit branch.
            If sw.ElapsedMilliseconds > 300 Then
                quickWheel = True
            Else
                quickWheel = False
            End If

            If sw.IsRunning And Not quickWheel Then

                Dim timeDiff As Long = sw.ElapsedMilliseconds
                ' Within 300 ms the step shrinks cubically with the gap: 0 ms gives 1/256, 150 ms
                ' gives 0.125/256, about 0.00049, and near 300 ms almost nothing.
                Dim maxWheelMove As Double = 1 - sw.ElapsedMilliseconds / 300
                maxWheelMove = maxWheelMove * maxWheelMove * maxWheelMove

                maxWheelMove = maxWheelMove / 256

                If e.Delta < 0 Then
                    Me.Value -= maxWheelMove
                Else
                    Me.Value += maxWheelMove
                End If
                sw.Restart()
            Else
                ' On the first wheel event, or after a pause, the step is one 16-bit unit,
                ' 1/65535.
                If e.Delta < 0 Then
                    Me.Value -= 1 / 65535
                Else
                    Me.Value += 1 / 65535
                End If
                sw.Reset()
                sw.Start()
            End If
            ' Each wheel event is applied at once, whereas drags are applied on release.
            ApplyValue()
        End If
    End Sub

    ''' <summary>
    ''' Handles GlobalMouseUp, so releasing outside the control still ends the drag; resetting
    ''' incrementValue stops the timer from stepping.
    ''' </summary>
    Private Sub uiFader_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.GlobalMouseUp
        If bDragging Then
            ApplyValue()
        End If
        bDragging = False
        incrementValue = 0
    End Sub

    Private Sub uiFader_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If Focused Then
            If bDragging Then
                If e.Button = System.Windows.Forms.MouseButtons.Left Then
                    Dim xMid As Integer = X + Width / 2

                    ' Same rate formula as the press; moving past either end holds the step at
                    ' ±0.1.
                    incrementValue = ((e.X - xMid) / (Width / 2)) * maxIncrementValue

                    If incrementValue > maxIncrementValue Then
                        incrementValue = maxIncrementValue
                    ElseIf incrementValue < -maxIncrementValue Then
                        incrementValue = -maxIncrementValue
                    End If
                End If
            End If
        End If

    End Sub

    Private Sub uiFader_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Key codes 96 to 105 are NumPad0 to NumPad9 in the Keys enumeration; these, Enter and
        ' Backspace are marked handled on key down as well as key up.
        If e.KeyCode >= 96 And e.KeyCode <= 105 Then e.Handled = True
        If e.KeyCode = System.Windows.Forms.Keys.Enter Then e.Handled = True
        If e.KeyCode = System.Windows.Forms.Keys.Back Then e.Handled = True
    End Sub

    Private Sub uiFader_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode >= 96 And e.KeyCode <= 105 Then
            ' The six-character limit counts a leading minus.
            If typedNum.Length < 6 Then
                typedNum = typedNum & (e.KeyCode - 96).ToString
            End If
            e.Handled = True
        End If

        ' Minus toggles the sign: an empty buffer becomes "-", a leading "-" is removed, and any
        ' other buffer gains one.
        If e.KeyCode = System.Windows.Forms.Keys.OemMinus Or e.KeyCode = System.Windows.Forms.Keys.Subtract Then
            If typedNum.Length = 0 Then
                typedNum = "-"
            ElseIf typedNum.Chars(0) = "-"c Then
                typedNum = typedNum.Replace("-", "")
            Else
                typedNum = "-" & typedNum
            End If
        End If

        ' Home and End set 0 or 1 through the ungated path without raising ValueApplied.
        If e.KeyCode = System.Windows.Forms.Keys.Home Then
            SetUnGatedValue(0)
        ElseIf e.KeyCode = System.Windows.Forms.Keys.End Then
            SetUnGatedValue(1)
        End If

        If e.KeyCode = System.Windows.Forms.Keys.Enter Then
            typedToValue()
            e.Handled = True
        End If

        If e.KeyCode = System.Windows.Forms.Keys.Back Then
            If typedNum.Length > 1 Then
                typedNum = typedNum.Remove(typedNum.Length - 1, 1)
            Else
                typedNum = ""
            End If
            e.Handled = True
        End If
        Parent.Invalidate()
    End Sub

    Private Sub typedToValue()
        ' A lone minus holds no number and is discarded.
        If typedNum = "-" Then typedNum = ""
        If typedNum <> "" Then
            Dim mode As uiElements.ValueMode

            If Me.valueMode = uiElements.ValueMode.Value_None Then mode = uiElements.currentValueMode Else mode = Me.valueMode

            Select Case mode
                Case uiElements.ValueMode.Value_Percent
                    ' The string converts implicitly to Double, so "50" in percent mode gives 0.5
                    ' and "255" in 8-bit mode gives 1; the ungated path means Min/Max clamping is
                    ' not applied.
                    SetUnGatedValue(typedNum / 100)
                Case uiElements.ValueMode.Value_8_Bit
                    SetUnGatedValue(typedNum / 255)
                Case uiElements.ValueMode.Value_16_Bit
                    SetUnGatedValue(typedNum / 65535)
            End Select
            ' Raised even when the mode matched none of the cases and nothing was set; the buffer
            ' is cleared either way.
            ApplyValue()
            typedNum = ""
        End If
    End Sub

    Private Sub timer_Tick(sender As Object, e As System.EventArgs) Handles timer.Tick
        ' Goes through the Value setter, so each step is gated and clamped; ValueApplied waits for
        ' the release.
        If Not incrementValue = 0 Then
            Value = Value + incrementValue
        End If
    End Sub


End Class
