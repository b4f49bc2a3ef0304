' Provides two custom-drawn controls hosted in a container: a fader holding a Value from 0 to 1,
' and a keyframe toggle button. The fader's Value changes through clicks and drags, the mouse
' wheel, Home/End and typed numpad digits. Each input path clamps through normalize and calls
' ApplyValue when the edit is committed: on mouse release, on each wheel tick, on Home/End, on
' Enter, or during the next draw after focus has moved away with digits still pending. draw reads
' the same Value and the typedNum buffer, so pending digits show in place of the value. The
' keyframe flips its Value on mouse down, raising toggled, and turns its context menu choices into
' Delete and SelectKeyTime events.
Imports System.Drawing.Drawing2D

Public Class uiFader
    Inherits uiDoubleValueControl
    Private buttonDown As Boolean
    Public BorderBrush As New SolidBrush(ContentDark.Color)
    Public BackgroundBrush As New SolidBrush(PanelDim.Color)
    ''' <summary>
    ''' Value_None means "use currentValueMode instead"; both draw and typedToValue resolve the mode
    ''' this way.
    ''' </summary>
    Public valueMode As ValueMode = ValueMode.Value_None
    Public Orientation As Orientation = Windows.Forms.Orientation.Horizontal
    Public Property Highlight As Boolean = False
    Public showValueText As Boolean = True
    Private bDragging As Boolean = False
    ''' <summary>
    ''' Measures the gap between wheel ticks, so quick successive ticks take larger steps.
    ''' </summary>
    Private sw As Stopwatch = New Stopwatch()
    ''' <summary>
    ''' Holds the numpad digits typed so far, at most six. While it is not empty it is shown instead
    ''' of the value, until typedToValue converts and clears it.
    ''' </summary>
    Private typedNum As String = ""

    Public Sub New(ByVal owner As container)
        MyBase.New(owner)
        Me.Bounds = New Rectangle(0, 0, 100, 20)
        Me.Focused = False
    End Sub
    Public Overrides Sub draw(ByVal gr As Graphics)
        MyBase.draw(gr)

        ' Half of the bar's thickness, used as the arc diameter, then clamped to 1..6. A
        ' horizontal bar 20 high gives 10, which clamps to 6. A height of 1 gives 0.5, which
        ' rounds to 0 on the Integer assignment and is then raised to 1.
        Dim cornerRadius As Integer
        If Orientation = Windows.Forms.Orientation.Horizontal Then
            cornerRadius = Bounds.Height / 2
        Else
            cornerRadius = Bounds.Width / 2
        End If
        If cornerRadius > 6 Then cornerRadius = 6
        If Bounds.Height < 1 Then Height = 1
        If Bounds.Width < 1 Then Width = 1
        If cornerRadius < 1 Then cornerRadius = 1
        Dim sf As New StringFormat()
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center

        Dim p As New GraphicsPath()
        p.AddArc(Bounds.X, Bounds.Y, cornerRadius, cornerRadius, 180, 90)
        p.AddArc(Bounds.X + Bounds.Width - cornerRadius, Bounds.Y, cornerRadius, cornerRadius, 270, 90)
        p.AddArc(Bounds.X + Bounds.Width - cornerRadius, Bounds.Y + Bounds.Height - cornerRadius, cornerRadius, cornerRadius, 0, 90)
        p.AddArc(Bounds.X, Bounds.Y + Bounds.Height - cornerRadius, cornerRadius, cornerRadius, 90, 90)
        p.AddLine(Bounds.X, Bounds.Y + Bounds.Height - cornerRadius, Bounds.X, CInt(Bounds.Y + cornerRadius / 2))

        ' Under the path's default alternate fill mode, the area shared by the rounded outline and
        ' the full rectangle cancels out. FillPath therefore paints only the corner slivers
        ' outside the rounded shape, hiding the square corners of the value fill.
        p.AddRectangle(Bounds)

        ' The fill scales with Value along the fader's axis. Horizontal: width 100 and Value 0.37
        ' give 37. Vertical: height 80 and Value 0.25 give height 20 with Y moved down 60, so the
        ' bar grows from the bottom.
        Dim valueRect As Rectangle = Bounds
        If Orientation = Windows.Forms.Orientation.Horizontal Then
            valueRect.Width = Bounds.Width * Value
        Else
            valueRect.Height = Bounds.Height * Value
            valueRect.Y = Bounds.Height - valueRect.Height + Bounds.Y
        End If

        Dim b_roundSquare As New GraphicsPath()
        b_roundSquare.AddArc(Bounds.X, Bounds.Y, cornerRadius, cornerRadius, 180, 90)
        b_roundSquare.AddArc(Bounds.X + Bounds.Width - cornerRadius, Bounds.Y, cornerRadius, cornerRadius, 270, 90)
        b_roundSquare.AddArc(Bounds.X + Bounds.Width - cornerRadius, Bounds.Y + Bounds.Height - cornerRadius, cornerRadius, cornerRadius, 0, 90)
        b_roundSquare.AddArc(Bounds.X, Bounds.Y + Bounds.Height - cornerRadius, cornerRadius, cornerRadius, 90, 90)
        b_roundSquare.AddLine(Bounds.X, Bounds.Y + Bounds.Height - cornerRadius, Bounds.X, CInt(Bounds.Y + cornerRadius / 2))

        Dim bg As SolidBrush
        If mouseHover Then
            bg = ControlSelect
        Else
            bg = ControlSelectDim
        End If

        gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        gr.FillRectangle(BackgroundBrush, Bounds)
        If Enabled Then
            gr.FillRectangle(bg, valueRect)
        End If
        gr.FillPath(BorderBrush, p)
        Using borderPen As New Pen(ContentDark, 1)
            gr.DrawPath(borderPen, b_roundSquare)
        End Using

        If Highlight Then
            Using highlightPen As New Pen(HoldNormal, 2)
                gr.DrawPath(highlightPen, b_roundSquare)
            End Using
        End If

        Dim vm As ValueMode = If(Me.valueMode = ValueMode.Value_None, currentValueMode, valueMode)
        Dim valueStr As String = ""
        ' Digits left pending when the fader loses focus are committed here during painting, which
        ' also calls ApplyValue.
        If Not Focused And typedNum <> "" Then
            typedToValue()
        End If
        If Enabled Then


            If showValueText Then
                Select Case vm
                    Case ValueMode.Value_Normal
                        ' The same Value is shown on three scales. For Value 0.5: Normal shows
                        ' 32767, DMX shows 127, Percent shows "50%".
                        valueStr = Math.Floor(Value * (2 ^ 16 - 1))
                    Case ValueMode.Value_DMX
                        valueStr = Math.Floor(Value * (2 ^ 8 - 1))
                    Case ValueMode.Value_Percent
                        valueStr = Math.Floor(Value * 100) & "%"
                End Select
            End If

            ' While digits are being typed they replace the formatted value, so the user sees the
            ' raw entry.
            If typedNum <> "" Then
                valueStr = typedNum
            End If
            If Not mouseHover Then
                gr.DrawString(Name & " " & valueStr, uiElements.standardFont, LightText, Bounds, sf)
            Else
                gr.DrawString(Name & " " & valueStr, uiElements.standardFont, LightText, Bounds, sf)
            End If
        End If
        sf.Dispose()
        p.Dispose()
        b_roundSquare.Dispose()
    End Sub
    Private Sub uiFader_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' Maps the click position to 0..1 along the axis. Vertical is measured up from Bottom, so
        ' a click at the bottom edge gives 0.
        If Bounds.Contains(e.Location) And e.Button = Windows.Forms.MouseButtons.Left Then
            If Orientation = Windows.Forms.Orientation.Horizontal Then
                Value = (e.X - Bounds.X) / Bounds.Width
            Else
                Value = (Bounds.Bottom - e.Y) / Bounds.Height
            End If
            ' Starts a drag. The new value is only applied once, on the global mouse-up.
            bDragging = True
            Value = normalize(Value)
        End If
    End Sub
    Private Function normalize(value As Double) As Double
        If value > 1 Then Return 1
        If value < 0 Then Return 0
        Return value

    End Function
    Private Sub uiFader_MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        If Bounds.Contains(e.Location) Then
            Handled = True

            ' A tick within 300 ms of the previous one counts as continued scrolling. A tick after
            ' a longer gap, or the first tick, is a fresh action.
            Dim notOld = sw.ElapsedMilliseconds > 300
            Dim oldAction = sw.IsRunning And Not notOld
            If oldAction Then
                Dim t = sw.ElapsedMilliseconds
                ' The step shrinks cubically with the gap. 0 ms gives 1/256, about 256 of 65535
                ' units. 150 ms gives 0.125/256, about 32 units. Restart then times the next gap.
                Dim d = (1.0 - sw.ElapsedMilliseconds / 300.0)
                d = d * d * d

                d = d / (256.0)
                If e.Delta < 0 Then
                    Value = Value - d
                Else
                    Value = Value + d
                End If
                Value = normalize(Value)
                sw.Restart()
            Else
                ' A fresh wheel action moves by exactly one unit of the 0..65535 scale.
                If e.Delta < 0 Then
                    Value = Value - 1 / (2 ^ 16 - 1)
                Else
                    Value = Value + 1 / (2 ^ 16 - 1)
                End If
                Value = normalize(Value)
                sw.Reset()
                sw.Start()

            End If
            ' Wheel changes are applied on every tick, unlike drags.
            ApplyValue()
        End If
    End Sub

    ''' <summary>
    ''' Handles GlobalMouseUp rather than the control's own MouseUp. The dragged value is committed
    ''' once, and the drag flag is cleared either way.
    ''' </summary>
    Private Sub uiFader_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.GlobalMouseUp

        If bDragging Then
            ApplyValue()
        End If
        bDragging = False
    End Sub

    Private Sub uiFader_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        ' Dragging updates Value only while the fader has focus and the left button is held.
        ' normalize clamps positions outside the bounds to 0 or 1.
        If Focused And bDragging Then
            If e.Button = Windows.Forms.MouseButtons.Left Then
                If Orientation = Windows.Forms.Orientation.Horizontal Then
                    Value = (e.X - Bounds.X) / Bounds.Width
                Else
                    Value = (Bounds.Bottom - e.Y) / Bounds.Height
                End If
                Value = normalize(Value)
            End If
        End If
    End Sub

    Private Sub uiFader_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Only marks numpad digits, Enter and Backspace as handled; the actual editing happens in
        ' KeyUp.
        If e.KeyCode >= Keys.NumPad0 And e.KeyCode <= Keys.NumPad9 Then
            e.Handled = True
        End If
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
        End If
        If e.KeyCode = Keys.Back Then
            e.Handled = True
        End If
    End Sub

    Private Sub uiFader_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode >= Keys.NumPad0 And e.KeyCode <= Keys.NumPad9 Then
            ' Extra digits beyond six are ignored. Six digits always fit CInt in typedToValue.
            If typedNum.Length < 6 Then
                ' Numpad key codes are consecutive, so NumPad7 minus NumPad0 gives the digit 7.
                Dim num As Integer = e.KeyCode - Keys.NumPad0
                typedNum = typedNum & num.ToString
            End If
            e.Handled = True
        End If
        ' Home and End jump straight to the ends and apply at once, independent of any typed
        ' digits.
        If e.KeyCode = Keys.Home Then
            Value = 0
            ApplyValue()
        ElseIf e.KeyCode = Keys.End Then
            Value = 1
            ApplyValue()
        End If
        If e.KeyCode = Keys.Enter Then
            typedToValue()
            e.Handled = True
        End If
        If e.KeyCode = Keys.Back Then
            ' Backspace on a single digit, or on an empty buffer, leaves it empty.
            If typedNum.Length > 1 Then
                typedNum = typedNum.Remove(typedNum.Length - 1, 1)
            Else
                typedNum = ""
            End If
            e.Handled = True
        End If
        ' Repaints the parent so the changed buffer or value is shown.
        Parent.Invalidate()
    End Sub

    ''' <summary>
    ''' Converts the typed digits on the resolved scale and clamps entries above the maximum to 1.
    ''' DMX "128" gives 128/255 ≈ 0.502, DMX "300" gives 1, and Percent "50" gives 0.5. For any
    ''' other mode Value is unchanged, but ApplyValue still runs and the buffer is cleared.
    ''' </summary>
    Private Sub typedToValue()
        If typedNum <> "" Then
            Dim vm As ValueMode = If(Me.valueMode = ValueMode.Value_None, currentValueMode, valueMode)
            Select Case vm
                Case ValueMode.Value_Percent
                    If CInt(typedNum) > 100 Then
                        Value = 1
                    Else
                        Value = normalize(typedNum / 100)
                    End If
                Case ValueMode.Value_DMX
                    If CInt(typedNum) > 255 Then
                        Value = 1
                    Else
                        Value = normalize(typedNum / 255)
                    End If
                Case ValueMode.Value_Normal
                    If CInt(typedNum) > 65535 Then
                        Value = 1
                    Else
                        Value = normalize(typedNum / (65535))
                    End If
            End Select
            ApplyValue()
            typedNum = ""
        End If
    End Sub
End Class

''' <summary>
''' A toggle button tied to one effectKeyframe, with a right-click menu for deleting it or selecting
''' its time.
''' </summary>
Public Class uiKeyframe
    Inherits uiControl
    Private buttonDown As Boolean
    Public buttonUpResource As String
    Public buttonDownResource As String
    Public bgColor As Color = Color.Gray
    Public Event toggled(ByVal sender As Object, ByVal e As EventArgs)
    Private _value As Boolean = False
    ''' <summary>
    ''' The setter raises toggled on every assignment, even when the value is unchanged.
    ''' setValueSilently skips the event.
    ''' </summary>
    Public Property Value As Boolean
        Get
            Return _value
        End Get
        Set(ByVal value As Boolean)
            _value = value
            RaiseEvent toggled(Me, New EventArgs)
        End Set
    End Property
    Private MenuStrip As New ContextMenuStrip
    Public keyObject As effectKeyframe

    Public Event Delete(ByVal sender As Object, ByVal e As EventArgs)
    Public Event SelectKeyTime(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New(ByVal owner As container, ByVal keyframe As effectKeyframe)
        MyBase.New(owner)
        keyObject = keyframe
        ' The handlers below reach the items by index, so this order ties item 0 to DeleteKey and
        ' item 1 to SelectTime.
        MenuStrip.Items.Add("Delete")
        MenuStrip.Items.Add("Select Time")
        AddHandler MenuStrip.Items(0).Click, AddressOf DeleteKey
        AddHandler MenuStrip.Items(1).Click, AddressOf SelectTime
    End Sub
    Public Sub setValueSilently(ByVal val As Boolean)
        _value = val
    End Sub
    Public Sub setPosition(pos As Integer)
        ' Centres the control on pos. With a width of 10 and pos 50, X becomes 45.
        Dim offset As Integer = Bounds.Width / 2
        Me.X = pos - offset

    End Sub

    Private Sub uiKeyframe_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' Any mouse button toggles the value here, including the right button that opens the menu
        ' on release.
        If Bounds.Contains(e.Location) And Enabled And Visible Then
            buttonDown = True
            Value = Not Value
            Parent.Invalidate(Bounds)
        End If
    End Sub

    Private Sub uiKeyframe_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If Bounds.Contains(e.Location) And e.Button = Windows.Forms.MouseButtons.Right Then
            ' e.Location is converted through the parent to screen coordinates, because Show
            ' expects them.
            MenuStrip.Show(Parent.PointToScreen(e.Location))
        End If
        If Enabled And Visible And buttonDown Then
            buttonDown = False
            Parent.Invalidate(Bounds)
        End If
    End Sub
    Private Sub DeleteKey(sender As Object, e As EventArgs)
        RaiseEvent Delete(Me, e)
    End Sub
    Private Sub SelectTime(sender As Object, e As EventArgs)
        RaiseEvent SelectKeyTime(Me, e)
    End Sub
    ''' <summary>
    ''' Draws a bitmap from the assembly's manifest resources into bounds. The stream and bitmap are
    ''' disposed right after drawing.
    ''' </summary>
    Public Sub addEmbeddedImage(ByVal name As String, ByVal bounds As Rectangle, ByVal gr As Graphics)
        Dim myAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        ' Manifest resource names are prefixed with the "Valnevo." namespace.
        Using myStream As IO.Stream = myAssembly.GetManifestResourceStream("Valnevo." & name)
            Using bmp As New Bitmap(myStream)
                gr.DrawImage(bmp, bounds)
            End Using
        End Using
    End Sub
End Class
