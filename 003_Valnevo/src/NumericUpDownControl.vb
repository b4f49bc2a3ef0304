''' <summary>
''' A numeric spin box made of a text box and two buttons placed inside this control's bounds. The
''' number lives in _value and is shown as text in textbox.Name. The buttons step it by Increment
''' and stop at Minimum or Maximum, and numeric text typed into the box is parsed back into _value.
''' ButtonLayout chooses stacked arrow buttons on the right, or '-' and '+' buttons on either side
''' of the text, and then runs ControlLayout again.
''' </summary>
Public Class NumericUpDownControl
    Inherits BaseControl
    Private _value As Double
    Public Property Value As Double
        Get
            Return _value
        End Get
        Set(value As Double)
            _value = value
            ' Writing the text keeps the box in step when the value is set from code. ValueChanged
            ' is raised on every set, even if the value is the same.
            textbox.Name = value.ToString
            RaiseEvent ValueChanged(Me, value)
        End Set
    End Property

    Private WithEvents textbox As TextBoxControl
    Private WithEvents btnUp As ButtonControl
    Private WithEvents btnDown As ButtonControl
    Public Property ButtonWidth As Integer = 32
    Public Property Increment As Double = 1.0
    Private _buttonLayout As Orientation = Orientation.Vertical
    Public Property ButtonLayout As Orientation
        Get
            Return _buttonLayout
        End Get
        Set(value As Orientation)
            _buttonLayout = value
            If value = Windows.Forms.Orientation.Horizontal Then
                btnUp.Name = "+"
                btnDown.Name = "-"
                ButtonWidth = 18
            Else
                btnUp.Name = "▴"
                btnDown.Name = "▾"
                ButtonWidth = 32
            End If
            ControlLayout()
        End Set
    End Property
    Public Property Minimum As Double = Double.MinValue
    Public Property Maximum As Double = Double.MaxValue
    Public Event ValueChanged(ByVal sender As Object, ByVal e As Double)
    Public Sub New(ByVal owner As Container, ByVal path As BindingPath)
        MyBase.New(owner, path)
        textbox = New TextBoxControl(Parent, BindingPath.Append("TextBox"))
        btnUp = New ButtonControl(Parent, BindingPath.Append("Up"))
        btnDown = New ButtonControl(Parent, BindingPath.Append("Down"))

        btnUp.Name = "▴"
        btnDown.Name = "▾"

        textbox.NumericOnly = True
        uiControls.Add(textbox)
        uiControls.Add(btnUp)
        uiControls.Add(btnDown)
        Layout()
    End Sub
    Public Overrides Sub ControlLayout()
        If ButtonLayout = Orientation.Vertical Then
            ' Vertical layout: the text box takes the full width minus one button column. Each
            ' button gets half the height, with up above down.
            textbox.Bounds = New Rectangle(Bounds.X, Bounds.Y, Bounds.Width - ButtonWidth, Bounds.Height)

            btnUp.Bounds = New Rectangle(textbox.Bounds.Right, Bounds.Y, ButtonWidth, Bounds.Height * 0.5)


            btnDown.Bounds = New Rectangle(textbox.Bounds.Right, btnUp.Bounds.Bottom, ButtonWidth, Bounds.Height * 0.5)
        Else
            btnDown.Bounds = New Rectangle(Bounds.X, Bounds.Y, ButtonWidth, Bounds.Height)
            ' Horizontal example with Bounds.Width 100 and ButtonWidth 18: minus spans 0–18, the
            ' text box starts at 21 and is 100−36−6=58 wide, and plus spans 82–100. The 6 covers
            ' the two 3-pixel gaps.
            textbox.Bounds = New Rectangle(btnDown.Bounds.Right + 3, Bounds.Y, Bounds.Width - ButtonWidth * 2 - 6, Bounds.Height)
            btnUp.Bounds = New Rectangle(textbox.Bounds.Right + 3, Bounds.Y, ButtonWidth, Bounds.Height)
        End If
        Parent.Invalidate()

    End Sub
    Private Sub NumericUpDownControl_Resized(sender As Object, e As EventArgs) Handles Me.Resized
        Layout()
    End Sub
    Private Sub btnUp_MouseUp(sender As Object, e As MouseEventArgs) Handles btnUp.MouseUp
        If IsNumeric(textbox.Name) Then
            ' Steps only when the shown text parses as a number, and clamps on overshoot. With
            ' Value 9.5, Increment 1 and Maximum 10, 10.5 is not below 10, so Value becomes 10.
            If Value + Increment < Maximum Then
                Value += Increment
            Else
                Value = Maximum
            End If
        End If
    End Sub

    Private Sub btnDown_MouseUp(sender As Object, e As MouseEventArgs) Handles btnDown.MouseUp
        If IsNumeric(textbox.Name) Then
            If Value - Increment > Minimum Then
                Value -= Increment
            Else
                Value = Minimum
            End If
        End If
    End Sub

    Private Sub textbox_TextChanged(sender As Object, Text As String) Handles textbox.TextChanged
        If IsNumeric(textbox.Name) Then
            ' Writes the field rather than the property, so the parsed number is not written back
            ' into the box. Typed values are not clamped to Minimum or Maximum.
            _value = CDbl(textbox.Name)
            RaiseEvent ValueChanged(Me, Value)
        End If
    End Sub
    ''' <summary>
    ''' Sets the value and its text without raising ValueChanged.
    ''' </summary>
    Public Sub SetValueSilently(value As Double)
        _value = value
        textbox.Name = _value.ToString
    End Sub
End Class
