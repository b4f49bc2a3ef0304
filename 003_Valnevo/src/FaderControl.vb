''' <summary>
''' Shows a value from 0 to 1 as a rounded bar, horizontal or vertical, with a filled part, an
''' outline and optional name and value text. Pressing and dragging the mouse sets Value from the
''' pointer position. The wheel nudges Value by a step that grows when wheel events come closer
''' together. Numpad digits collect into typed text, which is converted through the value mode on
''' Return, or during draw once focus is gone. Drag and wheel results pass through normalize, and
''' ApplyValue commits them on mouse release, on each wheel event and after typed input.
''' </summary>
Public Class FaderControl
    Inherits DoubleValueControl
Dim buttonDown As Boolean

Sub New(owner As Container, path As BindingPath)
    MyBase.New(owner, path)

    Me.Bounds = New Rectangle(0, 0, 100, 20)
    Me.Focused = False

    ' A range of 0 to 1 matches normalize and draw, which both treat Value as a fraction of the
    ' bar length.
    UseMin = True
    UseMax = True
    Min = 0
    Max = 1
End Sub


    Public BorderBrush As New SolidBrush(uiElements.ContentDark.Color)
    Public BackgroundBrush As New SolidBrush(uiElements.PanelDim.Color)
    ''' <summary>
    ''' The two brushes above are built new from uiElements colours, while these two take the
    ''' uiElements brushes as they are.
    ''' </summary>
    Public FaderValueBrush As SolidBrush = uiElements.ControlSelectDim
    Public FaderValueHoverBrush As SolidBrush = uiElements.ControlSelect

    ''' <summary>
    ''' Value_None means draw and typed input follow uiElements.currentValueMode instead of a mode
    ''' of this fader's own.
    ''' </summary>
    Public valueMode As uiElements.ValueMode = uiElements.ValueMode.Value_None
    Public Orientation As Windows.Forms.Orientation = Windows.Forms.Orientation.Horizontal

#Region "Properties"

    Private _highlight As Boolean = False
    Public Property Highlight As Boolean
        Get
            Return _highlight
        End Get
        Set(ByVal value As Boolean)
            _highlight = value
        End Set
    End Property
    Public showValueText As Boolean = True

#End Region


    Public Overrides Sub draw(gr As Graphics)
        MyBase.draw(gr)
        Dim path As New Drawing2D.GraphicsPath

        ' dia is the corner diameter: half the short side, capped at 6 and raised to at least 1. A
        ' height of 20 gives 10, then 6. A height of 1 gives 0.5, which rounds to 0 on assignment,
        ' then becomes 1.
        Dim dia As Integer
        If Orientation = Windows.Forms.Orientation.Horizontal Then
            dia = Bounds.Height / 2
        Else
            dia = Bounds.Width / 2
        End If

        If dia > 6 Then
            dia = 6
        End If
        ' Keeps the control at least one pixel each way, but dia was already taken from the old
        ' size, which is why dia is clamped separately.
        If Bounds.Height < 1 Then
            Height = 1
        End If
        If Bounds.Width < 1 Then
            Width = 1
        End If

        If dia < 1 Then
            dia = 1
        End If
        Dim sfmt As New StringFormat
        sfmt.Alignment = StringAlignment.Center
        sfmt.LineAlignment = StringAlignment.Center

        ' Four quarter arcs trace the rounded corners clockwise from the top left. With the
        ' default alternate fill mode, the area inside both this outline and the added rectangle
        ' cancels out, so filling the path paints only the corner pieces outside the arcs.
        path.AddArc(Bounds.X, Bounds.Y, dia, dia, 180, 90)
        path.AddArc(Bounds.X + Bounds.Width - dia, Bounds.Y, dia, dia, 270, 90)
        path.AddArc(Bounds.X + Bounds.Width - dia, Bounds.Y + Bounds.height - dia, dia, dia, 0, 90)
        path.AddArc(Bounds.X, Bounds.Y + Bounds.height - dia, dia, dia, 90, 90)
        path.AddLine(Bounds.X, Bounds.Y + Bounds.height - dia, Bounds.X, CInt(Bounds.Y + (dia / 2)))
        path.AddRectangle(Bounds)

        ' Rectangle is a structure, so fval is a copy that can be resized without touching Bounds.
        Dim fval = Bounds

        If Me.Orientation = Windows.Forms.Orientation.Horizontal Then
            fval.Width = Bounds.Width * Me.Value
        Else
            ' Vertical fill grows up from the bottom. For Bounds.Y 10, height 100 and Value 0.25,
            ' the fill height is 25 and its top is at Y 85.
            fval.Height = Bounds.Height * Me.Value
            fval.Y = (Bounds.Height - fval.Height) + Bounds.Y
        End If

        ' Same rounded outline without the rectangle, used only for stroking.
        Dim border As New Drawing2D.GraphicsPath
        border.AddArc(Bounds.X, Bounds.Y, dia, dia, 180, 90)
        border.AddArc(Bounds.X + Bounds.Width - dia, Bounds.Y, dia, dia, 270, 90)
        border.AddArc(Bounds.X + Bounds.Width - dia, Bounds.Y + Bounds.height - dia, dia, dia, 0, 90)
        border.AddArc(Bounds.X, Bounds.Y + Bounds.height - dia, dia, dia, 90, 90)
        border.AddLine(Bounds.X, Bounds.Y + Bounds.height - dia, Bounds.X, CInt(Bounds.Y + (dia / 2)))

        Dim selBrush As SolidBrush
        If mouseHover Then
            selBrush = FaderValueHoverBrush
        Else
            selBrush = FaderValueBrush
        End If

        ' Order matters: background, then the value fill, then the corner mask over the fill's
        ' square corners, then the outline, then the highlight on top.
        gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        gr.FillRectangle(BackgroundBrush, Bounds)
        If Me.Enabled Then
            gr.FillRectangle(selBrush, fval)
        End If
        gr.FillPath(BorderBrush, path)
        Using borderPen As New Pen(uiElements.ContentDark, 1)
            gr.DrawPath(borderPen, border)
        End Using
        If Highlight Then
            Using highlightPen As New Pen(uiElements.HoldNormal, 2)
                gr.DrawPath(highlightPen, border)
            End Using
        End If
        path.Dispose()
        border.Dispose()

        Dim vmode As uiElements.ValueMode
        If Me.valueMode = uiElements.ValueMode.Value_None Then
            vmode = uiElements.currentValueMode
        Else
            vmode = Me.valueMode
        End If
        Dim valText As String = ""
        ' Digits still typed when the fader loses focus are committed here, so they are not left
        ' pending.
        If Me.Focused = False And typedNum <> "" Then
            typedToValue()
        End If
        If Me.Enabled Then


            If showValueText Then
                ' Value 0.5 shows 127 in 8-bit mode, 32767 in 16-bit mode and 50% in percent mode.
                ' A mode not listed leaves the text empty.
                Select Case vmode
                    Case uiElements.ValueMode.Value_16_Bit
                        valText = Math.Floor(Me.Value * 65535)
                    Case uiElements.ValueMode.Value_8_Bit
                        valText = Math.Floor(Me.Value * 255)
                    Case uiElements.ValueMode.Value_Percent
                        valText = Math.Floor(Me.Value * 100) & "%"
                End Select
            End If

            ' While digits are being typed, they replace the value text.
            If typedNum <> "" Then
                valText = typedNum
            End If

            If Orientation = Windows.Forms.Orientation.Horizontal Then
                gr.DrawString(Name & " " & valText, uiElements.standardFont, uiElements.LightText, Bounds, sfmt)
            Else
                gr.DrawString(valText, uiElements.standardFont, uiElements.LightText, Bounds, sfmt)
                ' Far alignment puts the bold name at the bottom of the bar, below the centred
                ' value.
                sfmt.LineAlignment = StringAlignment.Far
                Using nameFont As New Font("Arial", 8, FontStyle.Bold)
                    gr.DrawString(Name, nameFont, uiElements.ContentLight, Bounds, sfmt)
                End Using
            End If
        End If
        sfmt.Dispose()


    End Sub

    Dim bDragging As Boolean = False

    ''' <summary>
    ''' The press position becomes a fraction of the bar: X 30 on a bar from X 0 with width 100
    ''' gives 0.3. The vertical case measures from the bottom edge. Nothing is committed here; that
    ''' waits for mouse up.
    ''' </summary>
    Private Sub uiFader_MouseDown(sender As Object, e As MouseEventArgs) Handles MyBase.MouseDown
        If Bounds.Contains(e.Location) And e.Button = Windows.Forms.MouseButtons.Left Then
            If Orientation = Windows.Forms.Orientation.Horizontal Then
                Me.Value = (e.X - Bounds.X) / Bounds.Width
            Else
                Me.Value = (Bounds.Bottom - e.Y) / Bounds.Height
            End If
            bDragging = True
            Value = normalize(Value)
        End If
    End Sub
    ''' <summary>
    ''' Clamps to 0..1, so 1.2 becomes 1 and -0.1 becomes 0.
    ''' </summary>
    Private Function normalize(value As Double) As Double
        If value > 1 Then
            Return 1
        ElseIf value < 0 Then
            Return 0
        Else
            Return value
        End If
    End Function

    Private Sub uiFader_MouseWheel(sender As Object, e As MouseEventArgs) Handles MyBase.MouseWheel
        If Bounds.Contains(e.Location) Then
            Handled = True
            Dim resetTimer As Boolean

            ' A pause over 300 ms, or a stopwatch never started, takes the fine single-step branch
            ' below.
            If sw.ElapsedMilliseconds > 300 Then resetTimer = True

            If sw.IsRunning And Not resetTimer Then
                Dim elapsedTime As Long = sw.ElapsedMilliseconds

                ' Step is (1 - t/300)^3 / 256. Events 0 ms apart move about 0.0039, and events 150
                ' ms apart move 0.125/256, about 0.00049.
                Dim [step] As Double = 1 - (sw.ElapsedMilliseconds / 300)
                [step] = ([step] * [step] * [step]) / 256

                If e.Delta < 0 Then
                    Value -= [step]
                Else
                    Value += [step]
                End If
                Value = normalize(Me.Value)
                sw.Restart()
            Else
                ' A first or isolated wheel tick moves exactly one 16-bit unit and starts timing
                ' for the next tick.
                If e.Delta < 0 Then
                    Me.Value -= 1 / 65535
                Else
                    Me.Value += 1 / 65535
                End If
                Value = normalize(Me.Value)
                sw.Reset()
                sw.Start()
            End If

            ApplyValue()
        End If
    End Sub
    Private sw As New Stopwatch
    ''' <summary>
    ''' Commits the dragged value once on release, only when the drag began in MouseDown; the flag
    ''' is cleared either way.
    ''' </summary>
    Private Sub uiFader_MouseUp(sender As Object, e As MouseEventArgs) Handles MyBase.GlobalMouseUp
        If bDragging Then
            ApplyValue()
        End If
        bDragging = False
    End Sub

    Private Sub uiFader_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove
        ' Unlike MouseDown, this does not test Bounds, so dragging past the edge still moves the
        ' value and normalize pins it. X 150 on a bar 100 wide gives 1.5, which becomes 1.
        If Me.Focused And bDragging Then
            If e.Button = Windows.Forms.MouseButtons.Left Then
                If Orientation = Windows.Forms.Orientation.Horizontal Then
                    Me.Value = (e.X - Bounds.X) / Bounds.Width
                Else
                    Me.Value = (Bounds.Bottom - e.Y) / Bounds.Height
                End If
                Value = normalize(Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Numpad digits typed so far, at most 6, so the CInt calls in typedToValue stay within range.
    ''' </summary>
    Dim typedNum As String = ""

    Private Sub uiFader_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' These keys are only marked handled here; KeyUp does the actual work.
        If e.KeyCode >= Keys.NumPad0 And e.KeyCode <= Keys.NumPad9 Then e.Handled = True
        If e.KeyCode = Keys.Return Then e.Handled = True
        If e.KeyCode = Keys.Back Then e.Handled = True
    End Sub

    Private Sub uiFader_KeyUp(sender As Object, e As KeyEventArgs) Handles MyBase.KeyUp
        If e.KeyCode >= Keys.NumPad0 And e.KeyCode <= Keys.NumPad9 Then
            If typedNum.Length < 6 Then
                ' The digit is the key code's offset from NumPad0, so NumPad7 appends "7".
                typedNum &= CInt(e.KeyCode) - Keys.NumPad0
            End If
            e.Handled = True
        End If
        If e.KeyCode = Keys.Home Then
            SetUnGatedValue(0)
        ElseIf e.KeyCode = Keys.End Then
            SetUnGatedValue(1)
        End If
        If e.KeyCode = Keys.Return Then
            typedToValue()
            e.Handled = True
        End If
        If e.KeyCode = Keys.Back Then
            ' Removes the last digit; with one digit or none left, the text is emptied.
            If typedNum.Length > 1 Then
                typedNum = typedNum.Remove(typedNum.Length - 1, 1)
            Else
                typedNum = ""
            End If
            e.Handled = True
        End If
        ' Redraws the parent so the typed digits or new value show at once.
        Parent.Invalidate()
    End Sub

    ''' <summary>
    ''' Divides the typed integer by the full scale of the resolved mode and caps anything above it
    ''' at 1. In percent mode "50" gives 0.5, and in 8-bit mode "300" gives 1. If no case matches,
    ''' no value is set, but ApplyValue still runs and the text is cleared.
    ''' </summary>
    Private Sub typedToValue()
        If typedNum <> "" Then

            Dim vmode As uiElements.ValueMode
            If Me.valueMode = uiElements.ValueMode.Value_None Then
                vmode = uiElements.currentValueMode
            Else
                vmode = Me.valueMode
            End If
            Select Case vmode
                Case uiElements.ValueMode.Value_Percent
                    If CInt(typedNum) > 100 Then
                        SetUnGatedValue(1)
                    Else
                        SetUnGatedValue(normalize(CDbl(typedNum) / 100))
                    End If
                Case uiElements.ValueMode.Value_8_Bit
                    If CInt(typedNum) > 255 Then
                        SetUnGatedValue(1)
                    Else
                        SetUnGatedValue(normalize(CDbl(typedNum) / 255))
                    End If
                Case uiElements.ValueMode.Value_16_Bit
                    If CInt(typedNum) > 65535 Then
                        SetUnGatedValue(1)
                    Else
                        SetUnGatedValue(normalize(CDbl(typedNum) / 65535))
                    End If
            End Select
            ApplyValue()
            typedNum = ""
        End If
    End Sub
#Region "Bindable Events and Properties"
    ''' <summary>
    ''' Setting ActionA or ActionB stores the value and raises the matching event with it.
    ''' </summary>
    Public Event BindingActionA(sender As Object, value As Double)
    Public Event BindingActionB(sender As Object, value As Double)
    Private _actionA As Double
    Private _actionB As Double
    <BindableInput()>
    Public Property ActionA As Double
        Get
            Return _actionA
        End Get
        Set(value As Double)
            _actionA = value
            RaiseEvent BindingActionA(Me, value)
        End Set
    End Property
    <BindableInput()>
    Public Property ActionB As Double
        Get
            Return _actionB
        End Get
        Set(value As Double)
            _actionB = value
            RaiseEvent BindingActionB(Me, value)
        End Set
    End Property
#End Region
End Class
